''' <summary>
''' Plays the runtime's caller, a DTM: a data model that the tests fill, and the context set up
''' around it with a tracer writing to Log.
''' </summary>
Public Class TestCaller
    Implements IRTDataModel, IRTDtmInformation

    Public DtmInfo As RTDtmInfo
    Public DeviceVersions As RTDeviceVersionInfo() = {}
    Public Languages As Integer() = {1031, 1033}
    ''' <summary>
    ''' Makes the function tree anew for each call, as the runtime changes the one it gets.
    ''' </summary>
    Public Functions As Func(Of CRTDtmFunctionInfo)
    Public ReadOnly Log As New StringWriter()
    Public ReadOnly Context As CRTContext

    Public Sub New(Optional ByVal aFdtVersion As CRTFdtVersionInfo = Nothing, Optional ByVal aAppPath As String = Nothing)
        Context = New CRTContext With {
            .XmlHelpers = New CRTXmlHelpers(If(aAppPath, AppContext.BaseDirectory)),
            .CurrentLanguageId = 1031,
            .DtmInterface = New CRTDtmInterface With {.DtmFdtVersion = If(aFdtVersion, CRTFdtVersionInfo.FdtVersion121), .FdtState = CRTDtmInterface.RTDtmFdtState.Configured},
            .DataModel = Me,
            .Tracer = New CTextWriterTracer(Log)}
    End Sub

    Public ReadOnly Property DtmInformation As IRTDtmInformation Implements IRTDataModel.DtmInformation
        Get
            Return Me
        End Get
    End Property

    Public Function GetDtmInfo() As RTDtmInfo Implements IRTDtmInformation.GetDtmInfo
        Return DtmInfo
    End Function

    Public Function GetDeviceVersions() As RTDeviceVersionInfo() Implements IRTDtmInformation.GetDeviceVersions
        Return DeviceVersions
    End Function

    Public Function GetDtmLanguages() As Integer() Implements IRTDtmInformation.GetDtmLanguages
        Return Languages
    End Function

    Public Function GetDtmFunctions() As CRTDtmFunctionInfo Implements IRTDataModel.GetDtmFunctions
        Return Functions()
    End Function

    ''' <summary>
    ''' Parses a document the runtime made; XPath takes the prefixes fdt and dtmi.
    ''' </summary>
    Public Shared Function Nodes(ByVal aXml As String, ByVal aXPath As String) As XmlNodeList
        Dim lDocument As New XmlDocument()
        lDocument.LoadXml(aXml)
        Dim lNamespaces As New XmlNamespaceManager(lDocument.NameTable)
        lNamespaces.AddNamespace("fdt", "x-schema:FDTDataTypesSchema.xml")
        lNamespaces.AddNamespace("dtmi", "x-schema:DTMInformationSchema.xml")
        Return lDocument.SelectNodes(aXPath, lNamespaces)
    End Function

    Public Shared Function Value(ByVal aXml As String, ByVal aXPath As String) As String
        Dim lNodes As XmlNodeList = Nodes(aXml, aXPath)
        Return If(lNodes.Count = 0, Nothing, lNodes(0).Value)
    End Function

End Class
