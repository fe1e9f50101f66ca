' Plays the runtime's caller, a DTM: it implements the data model, sets up the context and prints
' the DtmInfo and DtmFunctions documents that the runtime makes.
Module Program

    ''' <summary>
    ''' One class serves both interfaces, because DtmInformation hands back this same instance. The
    ''' device type data and the function tree therefore come from one object.
    ''' </summary>
    Private Class CExampleDataModel
        Implements IRTDataModel, IRTDtmInformation

        Public ReadOnly Property DtmInformation As IRTDtmInformation Implements IRTDataModel.DtmInformation
            Get
                Return Me
            End Get
        End Property

        Public Function GetDtmInfo() As RTDtmInfo Implements IRTDtmInformation.GetDtmInfo
            Return New RTDtmInfo With {.DtmName = "Example Flow DTM", .DtmVendor = "Example Vendor", .DtmVersion = "1.0.0",
                .DtmDescriptor = "DTM for the example flow meters", .DtmId = New Guid("6f0c7d2e-93b1-4c55-8a3e-1d2f3a4b5c6d"), .DtmDate = New Date(2026, 12, 1)}
        End Function

        ''' <summary>
        ''' These are the LCIDs the DTM offers. 1031 is also the CurrentLanguageId set in Main and
        ''' the LanguageId of the first document of lFlow.
        ''' </summary>
        Public Function GetDtmLanguages() As Integer() Implements IRTDtmInformation.GetDtmLanguages
            Return {1031, 1033}
        End Function

        Public Function GetDeviceVersions() As RTDeviceVersionInfo() Implements IRTDtmInformation.GetDeviceVersions
            ' Only the first two documents set a LanguageId. The product page sets none, and it is
            ' the only one that sets a documentClassification.
            Dim lFlow As New RTDeviceVersionInfo With {
                .manufacturerId = "0x1A", .deviceTypeId = "0x01", .deviceTypeVersion = "2", .deviceClassification = "flow",
                .deviceName = "Flow 100", .deviceVendor = "Example Vendor", .deviceVersion = "2.1", .deviceDate = "2026-11-20",
                .deviceTypeInformationPath = "docs\flow100.xml", .deviceIcon = "$(AppPath)icons/flow100.ico",
                .deviceTypeGuid = New Guid("0c9a5b41-7e2d-4f60-9b8a-2d3e4f5a6b7c"), .deviceTypeDatasetGuid = New Guid("1d0b6c52-8f3e-4071-ac9b-3e4f5a6b7c8d"),
                .deviceTypeSupportedDatasetGuids = {New Guid("1d0b6c52-8f3e-4071-ac9b-3e4f5a6b7c8d")},
                .ProtocolInfo = New RTDeviceVersionInfo.RTProtocolInfo With {.Name = "Profibus DP/V1", .Id = New Guid("036d1498-387b-11d4-86e1-00e0987270b9"), .Supported = False},
                .Documents = {
                    New RTDeviceVersionInfo.RTDocumentInfo With {.Label = "Handbuch", .FileOrUrl = "docs\flow100_de.pdf", .LanguageId = 1031},
                    New RTDeviceVersionInfo.RTDocumentInfo With {.Label = "Manual", .FileOrUrl = "docs\flow100_en.pdf", .LanguageId = 1033},
                    New RTDeviceVersionInfo.RTDocumentInfo With {.Label = "Product page", .documentClassification = "other", .FileOrUrl = "https://example.com/flow100"}}}
            ' This second device type sets only its identity fields. Documents, protocol info,
            ' icon, information path and supported dataset GUIDs stay unset.
            Dim lLevel As New RTDeviceVersionInfo With {
                .manufacturerId = "0x1A", .deviceTypeId = "0x02", .deviceTypeVersion = "1", .deviceClassification = "level",
                .deviceName = "Level 200", .deviceVendor = "Example Vendor", .deviceVersion = "1.0",
                .deviceTypeGuid = New Guid("2e1c7d63-904f-4182-bdac-4f5a6b7c8d9e"), .deviceTypeDatasetGuid = New Guid("3f2d8e74-a150-4293-cebd-5a6b7c8d9eaf")}
            ' Main later takes DtmDeviceTypes(0) of the loaded information as this instance's
            ' device type.
            Return {lFlow, lLevel}
        End Function

        ''' <summary>
        ''' TreeIds 1 to 6 are unique across both groups, and DefaultFunctionTreeId 1 names
        ''' OfflineParam. Main refers to the item ResetTotalizer by its Name when it sets a filter.
        ''' </summary>
        Public Function GetDtmFunctions() As CRTDtmFunctionInfo Implements IRTDataModel.GetDtmFunctions
            ' All three are UI items with application ids. CRTFunctionCall.IsOnlineApplicationId
            ' counts online parameterize and diagnosis as online, but not offline parameterize.
            Dim lSetup As New CRTDtmFunctionInfo.CFunctionGroup With {.Name = "Setup", .Label = "Setup", .Items = {
                New CRTDtmFunctionInfo.CUIFunctionItem With {.Name = "OfflineParam", .Label = "Offline parameterize", .TreeId = 1, .ApplicationId = CRTFunctionCall.RTFdtApplicationId.faiOfflineParameterize},
                New CRTDtmFunctionInfo.CUIFunctionItem With {.Name = "OnlineParam", .Label = "Online parameterize", .TreeId = 2, .ApplicationId = CRTFunctionCall.RTFdtApplicationId.faiOnlineParameterize},
                New CRTDtmFunctionInfo.CUIFunctionItem With {.Name = "Diagnosis", .Label = "Diagnosis", .TreeId = 3, .ApplicationId = CRTFunctionCall.RTFdtApplicationId.faiDiagnosis}}}
            ' SensorDiagnosis sets no FunctionState and so stays Undefined. ResetTotalizer is
            ' Online_only, and FactoryTest turns off the Visible default of True.
            Dim lService As New CRTDtmFunctionInfo.CFunctionGroup With {.Name = "Service", .Label = "Service", .Descriptor = "Service functions", .Items = {
                New CRTDtmFunctionInfo.CUIFunctionItem With {.Name = "SensorDiagnosis", .Label = "Sensor diagnosis", .TreeId = 4, .ApplicationId = CRTFunctionCall.RTFdtApplicationId.faiDiagnosis},
                New CRTDtmFunctionInfo.CInvokeFunctionItem With {.Name = "ResetTotalizer", .Label = "Reset totalizer", .TreeId = 5, .FunctionState = CRTDtmFunctionInfo.DtmFunctionState.Online_only},
                New CRTDtmFunctionInfo.CInvokeFunctionItem With {.Name = "FactoryTest", .Label = "Factory test", .TreeId = 6, .Visible = False}}}
            Return New CRTDtmFunctionInfo With {.Items = {lSetup, lService}, .DocumentsLabel = "Documents", .DefaultFunctionTreeId = 1}
        End Function
    End Class

    Sub Main()
        ' Forms are read from XMLForms under the base directory. Traces go to standard error, so
        ' only the XML reaches standard output. FdtState Configured lies below Online in
        ' RTDtmFdtState, so the instance does not count as online.
        Dim lContext As New CRTContext With {
            .XmlHelpers = New CRTXmlHelpers(AppContext.BaseDirectory),
            .CurrentLanguageId = 1031,
            .DtmInterface = New CRTDtmInterface With {.DtmFdtVersion = CRTFdtVersionInfo.FdtVersion121, .FdtState = CRTDtmInterface.RTDtmFdtState.Configured},
            .DataModel = New CExampleDataModel(),
            .Tracer = New CTextWriterTracer(Console.Error)}

        ' The information is loaded from the context before its XML is written.
        Dim lInformation As New CRTDtmInformation()
        lInformation.LoadInformationFromDataModel(lContext)
        Console.WriteLine(lInformation.CreateXML(lContext))

        ' The context's device type is set from the loaded device types before the functions are
        ' built.
        lContext.DtmDeviceInfo = lInformation.DtmDeviceTypes(0)
        Dim lFunctions As New CRTDtmFunctions()
        ' The filter for ResetTotalizer is set before BuildFunctions and for the same phase,
        ' dopOperation, which is the single bit 4 of RTDtmOperationPhase.
        lFunctions.SetFunctionFilter("ResetTotalizer", CRTDtmFunctions.RTFunctionStatusFlags.fsfToggle, False, CRTOperationPhase.RTDtmOperationPhase.dopOperation)
        lFunctions.BuildFunctions(lContext, CRTOperationPhase.RTDtmOperationPhase.dopOperation)
        Console.WriteLine(lFunctions.CreateXML(lContext))
    End Sub

End Module
