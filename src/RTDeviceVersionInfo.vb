''' <summary>
''' One device type of the DTM, as its data model gives it. The version and the date are texts
''' that the runtime parses.
''' </summary>
Public Structure RTDeviceVersionInfo

    Public Structure RTProtocolInfo
        Public Name As String
        Public Id As Guid
        Public Supported As Boolean
    End Structure

    Public Structure RTDocumentInfo
        Public Label As String
        Public documentClassification As String
        Public FileOrUrl As String
        ''' <summary>
        ''' The LCID of the document's language; 0 for a language neutral document.
        ''' </summary>
        Public LanguageId As Integer

        ''' <summary>
        ''' FileOrUrl when it is an absolute http, https or ftp URL, else String.Empty.
        ''' </summary>
        Public Function GetAsWebLink() As String
            Dim lUri As Uri = Nothing
            If Uri.TryCreate(FileOrUrl, UriKind.Absolute, lUri) AndAlso _
                    (lUri.Scheme = Uri.UriSchemeHttp OrElse lUri.Scheme = Uri.UriSchemeHttps OrElse lUri.Scheme = Uri.UriSchemeFtp) Then
                Return FileOrUrl
            End If
            Return String.Empty
        End Function
    End Structure

    Public manufacturerId As String
    Public deviceTypeId As String
    Public subDeviceType As String
    Public deviceTypeInformation As String
    Public deviceTypeInformationPath As String
    Public deviceTypeVersion As String
    Public deviceClassification As String
    Public deviceName As String
    Public deviceVendor As String
    Public deviceVersion As String
    Public deviceDescriptor As String
    Public deviceDate As String
    Public deviceIcon As String
    Public deviceImage As String
    Public deviceTypeGuid As Guid
    Public deviceTypeDatasetGuid As Guid
    Public deviceTypeSupportedDatasetGuids As Guid()
    Public ProtocolInfo As RTProtocolInfo
    Public Documents As RTDocumentInfo()

End Structure
