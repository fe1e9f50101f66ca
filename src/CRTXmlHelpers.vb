''' <summary>
''' The form language. A form is the XML text file XMLForms/name.xml under the application path;
''' a tag $(Name) stands in an attribute value or in text. The element that carries a tag is the
''' innermost element whose start tag or own text holds it.
''' </summary>
Public Class CRTXmlHelpers

    ' One piece of markup: a comment, a CDATA section, or any tag or declaration, with quoted values.
    Private Shared ReadOnly m_Markup As New Regex("<(?:!--.*?--|!\[CDATA\[.*?\]\]|(?:[^>""']|""[^""]*""|'[^']*')*)>", RegexOptions.Singleline)
    Private Shared ReadOnly m_AnyTag As New Regex("\$\(([^)]+)\)")

    Private ReadOnly m_AppPath As String

    Public Sub New(ByVal aAppPath As String)
        m_AppPath = aAppPath
    End Sub

    Public ReadOnly Property AppPath() As String
        Get
            Return m_AppPath
        End Get
    End Property

    Public ReadOnly Property XMLFormPath() As String
        Get
            Return Path.Combine(m_AppPath, "XMLForms")
        End Get
    End Property

    ''' <summary>
    ''' The text of the form aFormName. A missing form throws an ApplicationException when
    ''' abRequired, else gives aDefault.
    ''' </summary>
    Public Function GetInstanceXMLForm(ByVal aFormName As String, ByVal abRequired As Boolean, ByVal aDefault As String) As String
        Dim sFile As String = Path.Combine(XMLFormPath, aFormName & ".xml")
        If File.Exists(sFile) Then
            Return File.ReadAllText(sFile)
        End If
        If abRequired Then
            Throw New ApplicationException(String.Format("The XML form '{0}' was not found.", sFile))
        End If
        Return aDefault
    End Function

    ''' <summary>
    ''' Replaces every $(aTag) by the value as XML text, escaped for XML when abEncode. A value
    ''' Nothing leaves the tag in place.
    ''' </summary>
    Public Sub ReplaceXMLFormTag(ByRef aXml As String, ByVal aTag As String, ByVal aValue As Object, ByVal abEncode As Boolean)
        If aValue Is Nothing Then
            Return
        End If
        Dim sValue As String
        If TypeOf aValue Is Boolean Then
            sValue = If(CBool(aValue), "true", "false")
        ElseIf TypeOf aValue Is Date Then
            sValue = CDate(aValue).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        ElseIf TypeOf aValue Is IFormattable Then
            sValue = DirectCast(aValue, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Else
            sValue = aValue.ToString()
        End If
        If abEncode Then
            sValue = System.Security.SecurityElement.Escape(sValue)
        End If
        aXml = aXml.Replace("$(" & aTag & ")", sValue)
    End Sub

    ''' <summary>
    ''' A value Nothing removes each attribute whose value holds $(aTag); any other value replaces
    ''' the tag as ReplaceXMLFormTag does.
    ''' </summary>
    Public Sub ProcessXMLFormTagAttribute(ByRef aXml As String, ByVal aTag As String, ByVal aValue As Object)
        If aValue Is Nothing Then
            Dim sTag As String = Regex.Escape("$(" & aTag & ")")
            aXml = Regex.Replace(aXml, "\s+[\w:.-]+\s*=\s*(?:""[^""]*" & sTag & "[^""]*""|'[^']*" & sTag & "[^']*')", String.Empty)
        Else
            ReplaceXMLFormTag(aXml, aTag, aValue, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes the element that carries $(aTag) once per value, the tag replaced by that value.
    ''' Nothing or no values remove the element.
    ''' </summary>
    Public Sub ProcessXMLFormTagElementList(ByRef aXml As String, ByVal aTag As String, ByVal aValues As IEnumerable)
        Dim sTag As String = "$(" & aTag & ")"
        Dim nTag As Integer = aXml.IndexOf(sTag, StringComparison.Ordinal)
        While nTag >= 0
            Dim nEnd As Integer
            Dim nStart As Integer = FindCarryingElement(aXml, nTag, nEnd)
            Dim sElement As String = aXml.Substring(nStart, nEnd - nStart)
            Dim lElements As New StringBuilder()
            If aValues IsNot Nothing Then
                For Each lValue As Object In aValues
                    Dim sCopy As String = sElement
                    ReplaceXMLFormTag(sCopy, aTag, lValue, True)
                    lElements.Append(sCopy)
                Next
            End If
            aXml = aXml.Remove(nStart, nEnd - nStart).Insert(nStart, lElements.ToString())
            nTag = aXml.IndexOf(sTag, nStart + lElements.Length, StringComparison.Ordinal)
        End While
    End Sub

    ''' <summary>
    ''' Cuts the element that carries $(aTag) out of aForm and returns it. The search starts at
    ''' aPos (-1: at the start), and aPos is left where the element was cut.
    ''' </summary>
    Public Function ExtractXMLFormTaggedElement(ByRef aForm As String, ByVal aTag As String, ByRef aPos As Integer) As String
        Dim nTag As Integer = aForm.IndexOf("$(" & aTag & ")", Math.Max(aPos, 0), StringComparison.Ordinal)
        If nTag < 0 Then
            Throw New ApplicationException(String.Format("The tag '{0}' was not found in the XML form.", aTag))
        End If
        Dim nEnd As Integer
        Dim nStart As Integer = FindCarryingElement(aForm, nTag, nEnd)
        Dim sElement As String = aForm.Substring(nStart, nEnd - nStart)
        aForm = aForm.Remove(nStart, nEnd - nStart)
        aPos = nStart
        Return sElement
    End Function

    ''' <summary>
    ''' Removes every element that still carries a tag and returns the names of those tags.
    ''' </summary>
    Public Function RemoveAllTaggedElements(ByRef aXml As String) As String()
        Dim lRemoved As New List(Of String)
        Dim lTag As Match = m_AnyTag.Match(aXml)
        While lTag.Success
            Dim nEnd As Integer
            Dim nStart As Integer = FindCarryingElement(aXml, lTag.Index, nEnd)
            aXml = aXml.Remove(nStart, nEnd - nStart)
            lRemoved.Add(lTag.Groups(1).Value)
            lTag = m_AnyTag.Match(aXml)
        End While
        Return lRemoved.ToArray()
    End Function

    ''' <summary>
    ''' Parses aXml. A parse error throws an ApplicationException when abThrowOnError, else gives
    ''' Nothing.
    ''' </summary>
    Public Function CreateDocFromXML(ByVal aXml As String, ByVal abThrowOnError As Boolean) As XmlDocument
        Dim lDocument As New XmlDocument()
        Try
            lDocument.LoadXml(aXml)
        Catch ex As XmlException
            If abThrowOnError Then
                Throw New ApplicationException(ex.Message, ex)
            End If
            Return Nothing
        End Try
        Return lDocument
    End Function

    ''' <summary>
    ''' Selects nodes below aNode. aNamespaceManager Nothing makes a new one; with
    ''' abAddDocumentNamespaces each prefix declared on the document element is added to it.
    ''' </summary>
    Public Function SelectNodes(ByVal aNode As XmlNode, ByVal aXPath As String, ByVal aNamespaceManager As XmlNamespaceManager, ByVal abAddDocumentNamespaces As Boolean) As XmlNodeList
        Dim lDocument As XmlDocument = If(TryCast(aNode, XmlDocument), aNode.OwnerDocument)
        If aNamespaceManager Is Nothing Then
            aNamespaceManager = New XmlNamespaceManager(lDocument.NameTable)
        End If
        If abAddDocumentNamespaces Then
            For Each lAttribute As XmlAttribute In lDocument.DocumentElement.Attributes
                If lAttribute.Prefix = "xmlns" Then
                    aNamespaceManager.AddNamespace(lAttribute.LocalName, lAttribute.Value)
                End If
            Next
        End If
        Return aNode.SelectNodes(aXPath, aNamespaceManager)
    End Function

    ''' <summary>
    ''' The start of the element that carries the tag at aTagPos; aEnd is set behind its end.
    ''' </summary>
    Private Shared Function FindCarryingElement(ByVal aXml As String, ByVal aTagPos As Integer, ByRef aEnd As Integer) As Integer
        Dim lOpen As New Stack(Of Integer)
        Dim nStart As Integer = -1
        Dim nDepth As Integer
        For Each lMarkup As Match In m_Markup.Matches(aXml)
            Dim bEmpty As Boolean = lMarkup.Value.StartsWith("<!") OrElse lMarkup.Value.StartsWith("<?") OrElse lMarkup.Value.EndsWith("/>")
            If nStart < 0 AndAlso lMarkup.Index > aTagPos Then
                ' The tag stands in the text of the innermost open element.
                If lOpen.Count = 0 Then
                    Exit For
                End If
                nStart = lOpen.Peek()
                nDepth = lOpen.Count
            ElseIf nStart < 0 AndAlso lMarkup.Index + lMarkup.Length > aTagPos Then
                ' The tag stands in this start tag.
                nStart = lMarkup.Index
                nDepth = lOpen.Count + 1
                If bEmpty Then
                    aEnd = lMarkup.Index + lMarkup.Length
                    Return nStart
                End If
            End If
            If lMarkup.Value.StartsWith("</") Then
                lOpen.Pop()
                If nStart >= 0 AndAlso lOpen.Count < nDepth Then
                    aEnd = lMarkup.Index + lMarkup.Length
                    Return nStart
                End If
            ElseIf Not bEmpty Then
                lOpen.Push(lMarkup.Index)
            End If
        Next
        Throw New ApplicationException(String.Format("No element carries the tag at position {0} of the XML form.", aTagPos))
    End Function

End Class
