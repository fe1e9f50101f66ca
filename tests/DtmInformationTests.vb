''' <summary>
''' Checks how CRTDtmInformation turns a TestCaller's data model into DTM information XML. NewCaller
''' fills in a DTM and two device types: the first has every optional value and three documents, the
''' second only the required ones. CreateDtmInfo loads these and then creates the XML with the same
''' context. The results are read back through TestCaller.Value and Nodes, using the fdt and dtmi
''' prefixes. The tests cover output for FDT 1.2.1 and 1.2, version comparison, warnings for texts
''' that cannot be parsed, language variables, external references and a missing form.
''' </summary>
Public Class DtmInformationTests

    Private Shared Function NewCaller(Optional ByVal aFdtVersion As CRTFdtVersionInfo = Nothing) As TestCaller
        Dim lCaller As New TestCaller(aFdtVersion)
        ' The ampersand in the vendor must be escaped in the document, since the assertion reads
        ' it back through an XML parser.
        lCaller.DtmInfo = New RTDtmInfo With {.DtmName = "Test DTM", .DtmVendor = "Vendor & Co", .DtmVersion = "1.0", .DtmDate = New Date(2026, 12, 1)}
        Dim lDocuments As RTDeviceVersionInfo.RTDocumentInfo() = {
            New RTDeviceVersionInfo.RTDocumentInfo With {.Label = "Manual", .FileOrUrl = "manual.pdf", .LanguageId = 1031},
            New RTDeviceVersionInfo.RTDocumentInfo With {.Label = "Web", .documentClassification = "other", .FileOrUrl = "http://example.com/dev"},
            New RTDeviceVersionInfo.RTDocumentInfo With {.Label = "Setup", .FileOrUrl = "Setup.EXE"}}
        ' The second device type leaves every optional field empty, Documents and the dataset
        ' GUIDs included, to show what the output leaves out.
        lCaller.DeviceVersions = {
            New RTDeviceVersionInfo With {.manufacturerId = "0x1A", .deviceTypeId = "0x01", .deviceTypeVersion = "3", .deviceName = "Dev A",
                .deviceDate = "2026-11-20", .deviceTypeInformationPath = "docs\dev.xml", .deviceIcon = "$(AppPath)icons/a.ico", .deviceImage = "a.bmp",
                .deviceTypeDatasetGuid = New Guid("11111111-1111-1111-1111-111111111111"),
                .deviceTypeSupportedDatasetGuids = {New Guid("11111111-1111-1111-1111-111111111111"), New Guid("22222222-2222-2222-2222-222222222222")},
                .ProtocolInfo = New RTDeviceVersionInfo.RTProtocolInfo With {.Name = "Bus", .Id = New Guid("abcdef00-0000-0000-0000-000000000000"), .Supported = True},
                .Documents = lDocuments},
            New RTDeviceVersionInfo With {.manufacturerId = "0x1A", .deviceTypeId = "0x02", .deviceTypeVersion = "1", .deviceName = "Dev B"}}
        Return lCaller
    End Function

    ''' <summary>
    ''' LoadInformationFromDataModel has to run first. CreateXML writes what was loaded, using the
    ''' same context for the FDT version, the application path and the language.
    ''' </summary>
    Private Shared Function CreateDtmInfo(ByVal aCaller As TestCaller) As String
        Dim lInformation As New CRTDtmInformation()
        lInformation.LoadInformationFromDataModel(aCaller.Context)
        Return lInformation.CreateXML(aCaller.Context)
    End Function

    <Fact>
    Public Sub DtmInfoFdt121HoldsTheDtmAndItsDeviceTypes()
        Dim lCaller As TestCaller = NewCaller()
        Dim sXml As String = CreateDtmInfo(lCaller)
        Const sDevA As String = "//fdt:DtmDeviceType[@deviceTypeId='0x01']/"

        ' The caller's default FDT version, 1.2.1, is written to the root.
        Assert.Equal("1.2.1", TestCaller.Value(sXml, "/FDT/@fdtVersion"))
        Assert.Equal("Vendor & Co", TestCaller.Value(sXml, "//dtmi:DtmInfo/fdt:VersionInformation/@vendor"))
        ' The Date is written in year-month-day form, and so is the parsed device date text.
        Assert.Equal("2026-12-01", TestCaller.Value(sXml, "//dtmi:DtmInfo/fdt:VersionInformation/@date"))
        Assert.Equal(2, TestCaller.Nodes(sXml, "//fdt:DtmDeviceType").Count)
        ' The relative information path gets ..\ in front of it.
        Assert.Equal("..\docs\dev.xml", TestCaller.Value(sXml, sDevA & "@deviceTypeInformationPath"))
        Assert.Equal("3", TestCaller.Value(sXml, sDevA & "fdt:DtmDeviceTypeId/@version"))
        Assert.Equal("2026-11-20", TestCaller.Value(sXml, sDevA & "fdt:VersionInformation/@date"))
        Assert.Equal("11111111-1111-1111-1111-111111111111", TestCaller.Value(sXml, sDevA & "fdt:CurrentDataSetFormat/@id"))
        Assert.Equal(2, TestCaller.Nodes(sXml, sDevA & "fdt:SupportedDataSetFormat").Count)
        ' $(AppPath) is replaced with the context's application path. A path with no variable,
        ' such as a.bmp, is written unchanged.
        Assert.Equal(lCaller.Context.XmlHelpers.AppPath & "icons/a.ico", TestCaller.Value(sXml, sDevA & "fdt:DeviceIcon/@path"))
        Assert.Equal("a.bmp", TestCaller.Value(sXml, sDevA & "fdt:DeviceBitmap/@path"))
        ' The protocol GUID is written in upper case, and Supported True gives communicationType
        ' supported.
        Assert.Equal("ABCDEF00-0000-0000-0000-000000000000", TestCaller.Value(sXml, sDevA & "fdt:BusCategory/@busCategory"))
        Assert.Equal("supported", TestCaller.Value(sXml, sDevA & "fdt:BusCategory/@communicationType"))
        ' A document with no classification gets help. The type is url for an http link, exe for a
        ' name ending in .EXE whatever its case, and file for manual.pdf.
        Assert.Equal("help", TestCaller.Value(sXml, sDevA & "fdt:Document[@label='Manual']/@classification"))
        Assert.Equal("file", TestCaller.Value(sXml, sDevA & "fdt:Document[@label='Manual']/@type"))
        Assert.Equal("url", TestCaller.Value(sXml, sDevA & "fdt:Document[@label='Web']/@type"))
        Assert.Equal("exe", TestCaller.Value(sXml, sDevA & "fdt:Document[@label='Setup']/@type"))
        ' Each device type gets one Language element per LCID from GetDtmLanguages, here 1031 and
        ' 1033.
        Assert.Equal(2, TestCaller.Nodes(sXml, sDevA & "fdt:Language").Count)
        ' The second device type has no optional values and no lists but its languages.
        Assert.Empty(TestCaller.Nodes(sXml, "//fdt:DtmDeviceType[@deviceTypeId='0x02']/@deviceTypeInformationPath | //fdt:DtmDeviceType[@deviceTypeId='0x02']/fdt:DeviceIcon"))
        Assert.Equal(2, TestCaller.Nodes(sXml, "//fdt:DtmDeviceType[@deviceTypeId='0x02']/fdt:Language").Count)
        Assert.DoesNotContain("$(", sXml)
    End Sub

    <Fact>
    Public Sub DtmInfoBelowFdt121IsTransformedToFdt12()
        ' Below 1.2.1 the output is transformed to FDT 1.2: the root says 1.2, and the dataset
        ' formats and document classifications are dropped, while the device types and all three
        ' documents stay.
        Dim sXml As String = CreateDtmInfo(NewCaller(New CRTFdtVersionInfo(1, 2, 0)))

        Assert.Equal("1.2", TestCaller.Value(sXml, "/FDT/@fdtVersion"))
        Assert.Equal(2, TestCaller.Nodes(sXml, "//fdt:DtmDeviceType").Count)
        Assert.Empty(TestCaller.Nodes(sXml, "//fdt:CurrentDataSetFormat | //fdt:SupportedDataSetFormat | //fdt:Document/@classification"))
        Assert.Equal(3, TestCaller.Nodes(sXml, "//fdt:Document").Count)
    End Sub

    <Fact>
    Public Sub FdtVersionIncludesItselfAndLaterVersionsOnly()
        ' Includes is true when this version is equal to or later than the one given, comparing
        ' the major part, then the minor, then the third. 1.2.0 falls below on the third part and
        ' 0.9.9 on the major part.
        Assert.True(New CRTFdtVersionInfo(1, 2, 1).Includes(CRTFdtVersionInfo.FdtVersion121))
        Assert.True(New CRTFdtVersionInfo(1, 3, 0).Includes(CRTFdtVersionInfo.FdtVersion121))
        Assert.True(New CRTFdtVersionInfo(2, 0, 0).Includes(CRTFdtVersionInfo.FdtVersion121))
        Assert.False(New CRTFdtVersionInfo(1, 2, 0).Includes(CRTFdtVersionInfo.FdtVersion121))
        Assert.False(New CRTFdtVersionInfo(0, 9, 9).Includes(CRTFdtVersionInfo.FdtVersion121))
    End Sub

    <Fact>
    Public Sub InvalidVersionAndDateAreWarnedAndLoadingGoesOn()
        Dim lCaller As TestCaller = NewCaller()
        ' Array elements are variables, so setting a field through the index changes the stored
        ' structure that GetDeviceVersions returns.
        lCaller.DeviceVersions(0).deviceTypeVersion = "v3"
        lCaller.DeviceVersions(0).deviceDate = "not a date"
        Dim lInformation As New CRTDtmInformation()
        lInformation.LoadInformationFromDataModel(lCaller.Context)

        ' An unparseable version or date gives a warning, but neither device type is dropped and
        ' their other fields, such as the name, are still loaded.
        Assert.Equal(2, lInformation.DtmDeviceTypes.Length)
        Assert.Contains("Warning: Invalid device type ID version 'v3'", lCaller.Log.ToString())
        Assert.Contains("Warning: Invalid device type date 'not a date'", lCaller.Log.ToString())
        Assert.Equal("Dev A", lInformation.DtmDeviceTypes(0).DeviceName)
    End Sub

    <Fact>
    Public Sub LanguageVariablesOf1031()
        Dim sFrag As String = "<L id=""$(LanguageId)"" primary=""$(PrimaryLanguageId)"" iso=""$(ThreeLetterISOLanguageName)""/>"
        ' The call changes sFrag itself, so the parameter is passed by reference.
        CRTDtmInformation.SupplyLanguageFormVariables(sFrag, New TestCaller().Context)
        ' For 1031 the LanguageId is written as four hex digits, 0407, and the primary language
        ' ID, its low ten bits, as three hex digits, 007.
        Assert.Equal("<L id=""0407"" primary=""007"" iso=""deu""/>", sFrag)
    End Sub

    <Fact>
    Public Sub ExternalReferencesAreReplacedOrWarned()
        ' The temporary file is read during CreateDtmInfo, so it can be deleted right after.
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllText(sFile, "from a file")
        Dim lCaller As TestCaller = NewCaller()
        ' $(ext:path) is replaced by the whole text of the file at that path.
        lCaller.DtmInfo.DtmDescriptor = "$(ext:" & sFile & ")"
        lCaller.DtmInfo.DtmName = "$(ext:missing.txt)"
        Dim sXml As String = CreateDtmInfo(lCaller)
        File.Delete(sFile)

        Assert.Equal("from a file", TestCaller.Value(sXml, "//dtmi:DtmInfo/fdt:VersionInformation/@descriptor"))
        ' A reference that cannot be found is replaced by an empty string and a warning is logged,
        ' yet the document is still created.
        Assert.Equal("", TestCaller.Value(sXml, "//dtmi:DtmInfo/fdt:VersionInformation/@name"))
        Assert.Contains("Warning: DTMInformation: the external reference 'missing.txt' was not found", lCaller.Log.ToString())
    End Sub

    <Fact>
    Public Sub MissingFormIsLoggedAndGivesEmpty()
        ' The folder does not exist, so the form DTMInfo.xml cannot be loaded. The DTM info is
        ' kept to a name with no device types, so no warning comes before the error, which the
        ' StartsWith check needs.
        Dim lCaller As New TestCaller(aAppPath:=Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
        lCaller.DtmInfo = New RTDtmInfo With {.DtmName = "Test DTM"}
        Assert.Equal(String.Empty, CreateDtmInfo(lCaller))
        Assert.StartsWith("Error: MIDETRA.DTM.FDT.Runtime.CRTDtmInformation: xml_create_error", lCaller.Log.ToString())
        Assert.Contains("DTMInfo.xml", lCaller.Log.ToString())
    End Sub

End Class
