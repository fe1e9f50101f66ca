''' <summary>
''' An FDT version major.minor.release.
''' </summary>
Public Class CRTFdtVersionInfo

    Public Shared ReadOnly FdtVersion121 As New CRTFdtVersionInfo(1, 2, 1)

    Private ReadOnly m_Major As Integer
    Private ReadOnly m_Minor As Integer
    Private ReadOnly m_Release As Integer

    Public Sub New(ByVal aMajor As Integer, ByVal aMinor As Integer, ByVal aRelease As Integer)
        m_Major = aMajor
        m_Minor = aMinor
        m_Release = aRelease
    End Sub

    ''' <summary>
    ''' True when this version is aVersion or later.
    ''' </summary>
    Public Function Includes(ByVal aVersion As CRTFdtVersionInfo) As Boolean
        If m_Major <> aVersion.m_Major Then
            Return m_Major > aVersion.m_Major
        End If
        If m_Minor <> aVersion.m_Minor Then
            Return m_Minor > aVersion.m_Minor
        End If
        Return m_Release >= aVersion.m_Release
    End Function

    ''' <summary>
    ''' Replaces FDTVersion in the frag with "major.minor.release" when abFdt121, else with
    ''' "major.minor".
    ''' </summary>
    Public Sub FillIntoXMLFrag(ByRef aXmlFrag As String, ByVal aXmlHelpers As CRTXmlHelpers, ByVal abFdt121 As Boolean)
        Dim sVersion As String = m_Major & "." & m_Minor
        If abFdt121 Then
            sVersion &= "." & m_Release
        End If
        aXmlHelpers.ReplaceXMLFormTag(aXmlFrag, "FDTVersion", sVersion, True)
    End Sub

End Class
