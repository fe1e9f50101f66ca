''' <summary>
''' String conversions used when values are written into the XML forms.
''' </summary>
Public Class CRTConvStr

    ''' <summary>
    ''' The value as eight upper-case hex digits, so 1031 gives "00000407".
    ''' </summary>
    Public Shared Function GetIntegerHexStr(ByVal aValue As Integer) As String
        Return aValue.ToString("X8", CultureInfo.InvariantCulture)
    End Function

    Public Shared Function EmptyStringToNothing(ByVal aString As String) As String
        If aString = "" Then
            Return Nothing
        End If
        Return aString
    End Function

    Public Shared Function NothingToEmptyString(ByVal aString As String) As String
        If aString Is Nothing Then
            Return String.Empty
        End If
        Return aString
    End Function

End Class
