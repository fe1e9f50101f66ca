Imports AppId = MIDETRA.DTM.FDT.Runtime.CRTFunctionCall.RTFdtApplicationId
Imports FunctionState = MIDETRA.DTM.FDT.Runtime.CRTDtmFunctionInfo.DtmFunctionState
Imports Phase = MIDETRA.DTM.FDT.Runtime.CRTOperationPhase.RTDtmOperationPhase
Imports StatusFlags = MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions.RTFunctionStatusFlags

Public Class DtmFunctionsTests

    Private Shared Function UIFunction(ByVal aName As String, ByVal aTreeId As Integer, ByVal aAppId As AppId, Optional ByVal aState As FunctionState = FunctionState.Undefined) As CRTDtmFunctionInfo.CUIFunctionItem
        Return New CRTDtmFunctionInfo.CUIFunctionItem With {.Name = aName, .Label = aName, .TreeId = aTreeId, .ApplicationId = aAppId, .FunctionState = aState}
    End Function

    ''' <summary>
    ''' The ParamArray becomes the group's Items as it stands. The order given is therefore the
    ''' order the runtime sees, which the Main group's assertions depend on.
    ''' </summary>
    Private Shared Function Group(ByVal aName As String, ByVal ParamArray aItems As CRTDtmFunctionInfo.CFunctionItem()) As CRTDtmFunctionInfo.CFunctionGroup
        Return New CRTDtmFunctionInfo.CFunctionGroup With {.Name = aName, .Label = aName, .Items = aItems}
    End Function

    ''' <summary>
    ''' A caller whose tree is Diag {A, B diagnosis}, Main {C diagnosis, E plain, D diagnosis,
    ''' F observe}, Modes {Off offline only, On online only, Id identify, Hid hidden}; the
    ''' default function is Off.
    ''' </summary>
    Private Shared Function NewCaller(Optional ByVal aFdtVersion As CRTFdtVersionInfo = Nothing) As TestCaller
        Dim lCaller As New TestCaller(aFdtVersion)
        ' Tree IDs 1 to 10 are unique and follow the order of the items, so tree ID 4 is E and
        ' DefaultFunctionTreeId 7 is Off. The two invoke items, E and Hid, carry no application
        ' ID.
        lCaller.Functions = Function() New CRTDtmFunctionInfo With {.DefaultFunctionTreeId = 7, .Items = {
            Group("Diag", UIFunction("A", 1, AppId.faiDiagnosis), UIFunction("B", 2, AppId.faiDiagnosis)),
            Group("Main", UIFunction("C", 3, AppId.faiDiagnosis), New CRTDtmFunctionInfo.CInvokeFunctionItem With {.Name = "E", .Label = "E", .TreeId = 4},
                UIFunction("D", 5, AppId.faiDiagnosis), UIFunction("F", 6, AppId.faiObserve)),
            Group("Modes", UIFunction("Off", 7, AppId.faiNone, FunctionState.Offline_only), UIFunction("On", 8, AppId.faiNone, FunctionState.Online_only),
                UIFunction("Id", 9, AppId.faiIdentify), New CRTDtmFunctionInfo.CInvokeFunctionItem With {.Name = "Hid", .Label = "Hid", .TreeId = 10, .Visible = False})}}
        Return lCaller
    End Function

    ''' <summary>
    ''' BuildFunctions has to run before CreateXML, with the same context.
    ''' CreateXMLErrorsAreLoggedAndGiveEmpty shows that CreateXML alone logs an error and gives an
    ''' empty string.
    ''' </summary>
    Private Shared Function Build(ByVal aCaller As TestCaller, ByVal aFunctions As CRTDtmFunctions, Optional ByVal aPhase As Phase = Phase.dopOperation) As String
        aFunctions.BuildFunctions(aCaller.Context, aPhase)
        Return aFunctions.CreateXML(aCaller.Context)
    End Function

    Private Shared Function Enabled(ByVal aXml As String, ByVal aName As String) As String
        Return TestCaller.Value(aXml, "//*[@name='" & aName & "' and @functionId]/@enabled")
    End Function

    <Fact>
    Public Sub StandardFunctionsAreGroupedByApplicationId()
        ' The caller starts in the Configured state with FDT 1.2.1, and the phase defaults to
        ' operation.
        Dim sXml As String = Build(NewCaller(), New CRTDtmFunctions())

        ' Diag holds only diagnosis functions, so the whole group is written as one
        ' StandardFunctions element that carries the application ID.
        Assert.Equal("fdtDiagnosis", TestCaller.Value(sXml, "//StandardFunctions[@name='Diag']/@applicationId"))
        Assert.Equal(2, TestCaller.Nodes(sXml, "//StandardFunctions[@name='Diag']/Function").Count)
        ' C and D are gathered where C stood; F stays a single standard function.
        Assert.Equal("Main.fdtDiagnosis", TestCaller.Value(sXml, "//Functions[@name='Main']/*[1]/@name"))
        ' C and D share faiDiagnosis and are gathered in their tree order, although E stands
        ' between them in the tree.
        Assert.Equal("C D", String.Join(" ", TestCaller.Nodes(sXml, "//StandardFunctions[@name='Main.fdtDiagnosis']/Function/@name").Cast(Of XmlNode).Select(Function(n) n.Value)))
        Assert.Equal("fdtObserve", TestCaller.Value(sXml, "//Functions[@name='Main']/StandardFunction[@name='F']/@applicationId"))
        ' An invoke item gets no fdt:ApplicationId. A UI function whose application ID is not
        ' grouped, such as Id with faiIdentify, keeps it as a child element.
        Assert.Empty(TestCaller.Nodes(sXml, "//Function[@name='E']/fdt:ApplicationId"))
        Assert.Equal("fdtIdentify", TestCaller.Value(sXml, "//Function[@name='Id']/fdt:ApplicationId/text()"))
        ' Every variable in the form must have been replaced.
        Assert.DoesNotContain("$(", sXml)
    End Sub

    <Fact>
    Public Sub FunctionsAreEnabledByFdtState()
        Dim lCaller As TestCaller = NewCaller()
        Dim sOffline As String = Build(lCaller, New CRTDtmFunctions())
        ' The same caller is reused and only the FDT state changes between the two builds. Each
        ' build gets a fresh CRTDtmFunctions and, through the delegate, a fresh tree.
        lCaller.Context.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.Online
        Dim sOnline As String = Build(lCaller, New CRTDtmFunctions())

        ' Configured counts as offline here, so Off (offline only) is enabled and On is not. A
        ' with faiDiagnosis and Id with faiIdentify stay disabled until Online, while E, with no
        ' application ID, is enabled in both states.
        Assert.Equal({"true", "false", "false", "true", "false"}, {"Off", "On", "Id", "E", "A"}.Select(Function(n) Enabled(sOffline, n)))
        Assert.Equal({"false", "true", "true", "true", "true"}, {"Off", "On", "Id", "E", "A"}.Select(Function(n) Enabled(sOnline, n)))
        ' Visible False becomes hidden="true". Modes still stays visible because it holds visible
        ' functions, unlike the group in GroupWithOnlyHiddenFunctionsIsHidden.
        Assert.Equal("true", TestCaller.Value(sOffline, "//Function[@name='Hid']/@hidden"))
        Assert.Equal("false", TestCaller.Value(sOffline, "//Functions[@name='Modes']/@hidden"))
    End Sub

    <Fact>
    Public Sub GroupWithOnlyHiddenFunctionsIsHidden()
        Dim lCaller As New TestCaller()
        lCaller.Functions = Function() New CRTDtmFunctionInfo With {.Items = {
            Group("Hidden", New CRTDtmFunctionInfo.CInvokeFunctionItem With {.Name = "H", .Label = "H", .TreeId = 1, .Visible = False})}}
        ' Since its only function is hidden, the group itself is written as hidden.
        Assert.Equal("true", TestCaller.Value(Build(lCaller, New CRTDtmFunctions()), "//Functions[@name='Hidden']/@hidden"))
    End Sub

    <Fact>
    Public Sub DefaultFunctionIdIsDroppedWhenItsFunctionIsDisabled()
        Dim lCaller As TestCaller = NewCaller()
        ' In the Configured state the default function Off is enabled, so its tree ID 7 is
        ' written.
        Assert.Equal("7", TestCaller.Value(Build(lCaller, New CRTDtmFunctions()), "//DtmFunctions/@defaultFunctionId"))

        lCaller.Context.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.Online
        ' Online disables Off, and the defaultFunctionId attribute is then left out rather than
        ' pointing at a disabled function.
        Assert.Null(TestCaller.Value(Build(lCaller, New CRTDtmFunctions()), "//DtmFunctions/@defaultFunctionId"))
        ' AlwaysEnableDefaultFunction keeps the attribute and also enables Off in the Online
        ' state.
        Dim sXml As String = Build(lCaller, New CRTDtmFunctions() With {.AlwaysEnableDefaultFunction = True})
        Assert.Equal("7", TestCaller.Value(sXml, "//DtmFunctions/@defaultFunctionId"))
        Assert.Equal("true", Enabled(sXml, "Off"))
    End Sub

    <Fact>
    Public Sub Fdt12LeavesOutWhatFdt12Lacks()
        ' Under FDT 1.2.0 the defaultFunctionId is left out even though Off is enabled in the
        ' Configured state. The resizable and printable attributes and the fdt:ApplicationId
        ' elements are left out as well, yet their variables must still be replaced.
        Dim sXml As String = Build(NewCaller(New CRTFdtVersionInfo(1, 2, 0)), New CRTDtmFunctions())

        Assert.Null(TestCaller.Value(sXml, "//DtmFunctions/@defaultFunctionId"))
        Assert.Null(TestCaller.Value(sXml, "//StandardFunction[@name='F']/@resizable"))
        Assert.Null(TestCaller.Value(sXml, "//Function[@name='A']/@printable"))
        Assert.Empty(TestCaller.Nodes(sXml, "//Function[@name='Id']/fdt:ApplicationId"))
        Assert.DoesNotContain("$(", sXml)
    End Sub

    <Fact>
    Public Sub FiltersApplyPerOperationPhase()
        Dim lCaller As TestCaller = NewCaller()
        Dim lFunctions As New CRTDtmFunctions()
        ' With True as the third argument the function is removed from the tree, here only in the
        ' operation and maintenance phases.
        lFunctions.SetFunctionFilter("E", StatusFlags.fsfNone, True, Phase.dopOperation Or Phase.dopMaintenance)
        ' A filter set with no phase applies at least to operation and engineering, as the later
        ' builds show. fsfHidden with False keeps F but hides and disables it.
        lFunctions.SetFunctionFilter("F", StatusFlags.fsfHidden, False)
        ' These four filters remove every function of Modes, Hid included, which leaves that group
        ' empty.
        lFunctions.SetFunctionFilter("Off", StatusFlags.fsfNone, True)
        lFunctions.SetFunctionFilter("On", StatusFlags.fsfNone, True)
        lFunctions.SetFunctionFilter("Id", StatusFlags.fsfNone, True)
        lFunctions.SetFunctionFilter("Hid", StatusFlags.fsfNone, True)

        Dim sOperation As String = Build(lCaller, lFunctions, Phase.dopOperation)
        Assert.Empty(TestCaller.Nodes(sOperation, "//Function[@name='E']"))
        ' A removed function is not kept in the cache either, so looking up its tree ID 4 gives
        ' Nothing.
        Assert.Null(lFunctions.GetCachedFunctionInfo(4))
        Assert.Equal("true", TestCaller.Value(sOperation, "//StandardFunction[@name='F']/@hidden"))
        Assert.Equal("false", Enabled(sOperation, "F"))
        ' A group whose functions are all removed is removed too.
        Assert.Empty(TestCaller.Nodes(sOperation, "//Functions[@name='Modes']"))

        ' Engineering is not one of E's filter phases, so E is kept there.
        Dim sEngineering As String = Build(lCaller, lFunctions, Phase.dopEngineering)
        Assert.Single(TestCaller.Nodes(sEngineering, "//Function[@name='E']"))

        ' Removing the filter for one phase leaves it in force for the others: F is shown in
        ' engineering but still hidden in operation.
        lFunctions.RemoveFunctionFilter("F", Phase.dopEngineering)
        Assert.Equal("false", TestCaller.Value(Build(lCaller, lFunctions, Phase.dopEngineering), "//StandardFunction[@name='F']/@hidden"))
        Assert.Equal("true", TestCaller.Value(Build(lCaller, lFunctions, Phase.dopOperation), "//StandardFunction[@name='F']/@hidden"))

        ' The delegate's filter comes before a set one; Nothing from it leaves the set one.
        lFunctions.EnumeratedFunctionFilter = Function(aPhase, aInfo) If(aInfo.Name = "E", New CRTDtmFunctions.CRTFunctionFilter With {.nStatusFlags = StatusFlags.fsfChecked}, Nothing)
        ' The delegate's filter overrides E's set removal filter, so E is present again and
        ' checked. The delegate gives Nothing for the Modes functions, so they stay removed along
        ' with their group.
        sOperation = Build(lCaller, lFunctions, Phase.dopOperation)
        Assert.Equal("true", TestCaller.Value(sOperation, "//Function[@name='E']/@checked"))
        Assert.Empty(TestCaller.Nodes(sOperation, "//Functions[@name='Modes']"))
    End Sub

    <Fact>
    Public Sub DocumentsFolderIsMergedIntoItsGroupOrAddedAtRoot()
        Dim lCaller As TestCaller = NewCaller()
        ' The one document has LanguageId 0, so it is active under the context's language 1031.
        lCaller.Context.DtmDeviceInfo = New CRTDtmInit With {.DtmDocuments = {New CRTDtmInit.RTDtmDocument With {.Label = "Manual", .FileOrUrl = "m.pdf"}}}
        ' The original delegate is kept so that each tree below gets fresh items with only
        ' DocumentsLabel changed.
        Dim lTree As Func(Of CRTDtmFunctionInfo) = lCaller.Functions

        lCaller.Functions = Function() New CRTDtmFunctionInfo With {.DocumentsLabel = "Main", .Items = lTree().Items}
        ' When DocumentsLabel equals the label of an existing group, the documents are added to
        ' that group. m.pdf gets the MIME type application/pdf.
        Assert.Equal("application/pdf", TestCaller.Value(Build(lCaller, New CRTDtmFunctions()), "//Functions[@name='Main']/Document[@label='Manual']/@mimeType"))

        lCaller.Functions = Function() New CRTDtmFunctionInfo With {.DocumentsLabel = "Documents", .Items = lTree().Items}
        Dim sXml As String = Build(lCaller, New CRTDtmFunctions())
        ' When no group has that label, a new group named DtmDocuments, with that label, is
        ' appended as the last child of the root Functions element, whose name is empty.
        Assert.Equal("Documents", TestCaller.Value(sXml, "//Functions[@name='']/Functions[last()]/@label"))
        Assert.Equal("DtmDocuments", TestCaller.Value(sXml, "//Functions[@name='']/Functions[last()]/@name"))
        ' The document appears once, only in the new group.
        Assert.Single(TestCaller.Nodes(sXml, "//Document"))
    End Sub

    <Fact>
    Public Sub ActiveDocumentsAreOfTheCurrentLanguageOrNeutralWithTheirMimeTypes()
        Dim lContext As CRTContext = New TestCaller().Context
        ' The context's language is 1031, so only the 1033 document is left out. The documents
        ' with LanguageId 0 count as neutral.
        Dim lDocuments As CRTDtmInit.RTDtmDocument() = {
            New CRTDtmInit.RTDtmDocument With {.Label = "pdf", .FileOrUrl = "a.PDF", .LanguageId = 1031},
            New CRTDtmInit.RTDtmDocument With {.Label = "english", .FileOrUrl = "e.pdf", .LanguageId = 1033},
            New CRTDtmInit.RTDtmDocument With {.Label = "abc", .FileOrUrl = "b.abc"},
            New CRTDtmInit.RTDtmDocument With {.Label = "none", .FileOrUrl = "readme"},
            New CRTDtmInit.RTDtmDocument With {.Label = "url", .FileOrUrl = "http://example.com/page", .Type = CRTDtmInit.RTDtmDocument.RTDtmDocumentType.docTypeUrl},
            New CRTDtmInit.RTDtmDocument With {.Label = "exe", .FileOrUrl = "tool", .Type = CRTDtmInit.RTDtmDocument.RTDtmDocumentType.docTypeExe}}
        lContext.DtmDeviceInfo = New CRTDtmInit With {.DtmDocuments = lDocuments}

        Dim lActive As CRTDtmFunctionInfo.CDocumentItem() = CRTDtmFunctions.GetActiveFunctionDocuments(lContext)
        Assert.Equal({"pdf", "abc", "none", "url", "exe"}, lActive.Select(Function(d) d.Label))
        ' The MIME type comes from the file extension: application/ plus the extension in lower
        ' case (a.PDF gives application/pdf), text when there is no extension, html for a URL
        ' document and application for an executable.
        Assert.Equal({"application/pdf", "application/abc", "text", "html", "application"}, lActive.Select(Function(d) d.MimeType))

        lContext.CurrentLanguageId = 1036
        lContext.DtmDeviceInfo = New CRTDtmInit With {.DtmDocuments = {lDocuments(0), lDocuments(1)}}
        ' Under 1036 no document matches and none is neutral, so the result is Nothing rather than
        ' an empty array.
        Assert.Null(CRTDtmFunctions.GetActiveFunctionDocuments(lContext))
    End Sub

    <Fact>
    Public Sub CreateXMLErrorsAreLoggedAndGiveEmpty()
        Dim lCaller As TestCaller = NewCaller()
        ' CreateXML without BuildFunctions first gives an empty string and logs the error through
        ' the context's tracer.
        Assert.Equal(String.Empty, New CRTDtmFunctions().CreateXML(lCaller.Context))
        Assert.Contains("Error: MIDETRA.DTM.FDT.Runtime.CRTDtmFunctions: The XML document could not be created.", lCaller.Log.ToString())
        Assert.Contains("Functions must be built", lCaller.Log.ToString())

        ' The application path names a folder that does not exist, so the form DTMFuncs.xml cannot
        ' be read. The error is logged and the result is empty.
        Dim lMissing As New TestCaller(aAppPath:=Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
        lMissing.Functions = lCaller.Functions
        Assert.Equal(String.Empty, Build(lMissing, New CRTDtmFunctions()))
        Assert.Contains("DTMFuncs.xml", lMissing.Log.ToString())
    End Sub

End Class
