Public Class CRTFunctionCall

    ''' <summary>
    ''' The FDT application ids. faiAuditTrail, faiOnlineCompare and faiIdentify are no standard
    ''' functions; faiIdentify came with FDT 1.2.1.
    ''' </summary>
    Public Enum RTFdtApplicationId As Integer
        faiNone = 0
        faiOfflineParameterize
        faiOnlineParameterize
        faiDiagnosis
        faiForce
        faiObserve
        faiAuditTrail
        faiOnlineCompare
        faiIdentify
    End Enum

    ''' <summary>
    ''' "fdt" and the name after "fai", so faiDiagnosis gives "fdtDiagnosis". With abFdt121 False
    ''' an id that FDT 1.2 lacks gives Nothing.
    ''' </summary>
    Public Shared Function EncodeApplicationID(ByVal aAppId As RTFdtApplicationId, Optional ByVal abFdt121 As Boolean = True) As String
        If Not abFdt121 AndAlso aAppId = RTFdtApplicationId.faiIdentify Then
            Return Nothing
        End If
        Return "fdt" & aAppId.ToString().Substring(3)
    End Function

    Public Shared Function IsOnlineApplicationId(ByVal aAppId As RTFdtApplicationId) As Boolean
        Select Case aAppId
            Case RTFdtApplicationId.faiOnlineParameterize, RTFdtApplicationId.faiDiagnosis, RTFdtApplicationId.faiForce, _
                    RTFdtApplicationId.faiObserve, RTFdtApplicationId.faiOnlineCompare, RTFdtApplicationId.faiIdentify
                Return True
        End Select
        Return False
    End Function

End Class
