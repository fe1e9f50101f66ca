Imports MIDETRA.DTM.Global.Tracing

''' <summary>
''' Resolves the external references $(ext:FILE) of a frag.
''' </summary>
Public Class CRTExtResolver

    Private Shared ReadOnly m_ExtReference As New Regex("\$\(ext:([^)]+)\)")

    ''' <summary>
    ''' Replaces each external reference by the text of its file, relative to the form folder or
    ''' rooted. A missing file is reported as a warning and its reference removed.
    ''' </summary>
    Public Shared Sub ResolveReferences(ByVal aRTContext As CRTContext, ByRef aXmlFrag As String, ByVal aFragName As String)
        aXmlFrag = m_ExtReference.Replace(aXmlFrag, _
            Function(aMatch As Match)
                Dim sFile As String = Path.Combine(aRTContext.XmlHelpers.XMLFormPath, aMatch.Groups(1).Value)
                If File.Exists(sFile) Then
                    Return File.ReadAllText(sFile)
                End If
                aRTContext.Tracer.ReportMessage(String.Format("{0}: the external reference '{1}' was not found", aFragName, aMatch.Groups(1).Value), ITracer.RTSeverity.Warning)
                Return String.Empty
            End Function)
    End Sub

End Class
