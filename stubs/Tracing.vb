' Stand-in for the maker's tracing library MIDETRA.DTM.Global.Tracing, which cannot be had: only the
' members that the runtime calls, writing each message to a TextWriter.
Namespace Global.MIDETRA.DTM.Global.Tracing

    Public Interface ITracer
        Enum RTSeverity
            Information
            Warning
            [Error]
        End Enum

        Sub ReportMessage(ByVal aMessage As String, ByVal aSeverity As RTSeverity)
    End Interface

    ''' <summary>
    ''' Writes each message as a line "Severity: message" to the writer given to it.
    ''' </summary>
    Public Class CTextWriterTracer
        Implements ITracer

        Private ReadOnly m_Writer As System.IO.TextWriter

        Public Sub New(ByVal aWriter As System.IO.TextWriter)
            m_Writer = aWriter
        End Sub

        Public Sub ReportMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity) Implements ITracer.ReportMessage
            m_Writer.WriteLine(aSeverity.ToString() & ": " & aMessage)
        End Sub
    End Class

End Namespace
