''' <summary>
''' The DTM's side of the FDT interface: the FDT version it speaks and the state it is in.
''' </summary>
Public Class CRTDtmInterface

    ''' <summary>
    ''' In the order of the DTM's life; any state at or above Online counts as online.
    ''' </summary>
    Public Enum RTDtmFdtState As Integer
        Created
        Initialized
        Configured
        Online
    End Enum

    Public Property DtmFdtVersion As CRTFdtVersionInfo
    Public Property FdtState As RTDtmFdtState

End Class
