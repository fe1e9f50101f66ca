Public Class CRTOperationPhase

    ''' <summary>
    ''' The operation phases, one bit each, so that a set of phases is their sum.
    ''' </summary>
    <System.Flags()> _
    Public Enum RTDtmOperationPhase As Integer
        dopUndefined = 0
        dopEngineering = 1
        dopCommissioning = 2
        dopOperation = 4
        dopMaintenance = 8
        dopFilterAll = dopEngineering Or dopCommissioning Or dopOperation Or dopMaintenance
    End Enum

End Class
