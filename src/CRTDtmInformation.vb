' Builds the DtmInfo XML fragment that describes a DTM and the device types it handles, using data
' read from the runtime context's data model. LoadInformationFromDataModel is expected to run
' first. It stores the basic DTM record and turns each device version into a CRTDtmInit. CreateXML
' then fills the "DTMInfo" form template with the DTM properties and the joined device-type
' elements, substitutes path placeholders and resolves references. When the DTM's FDT version set
' lacks 1.2.1, it rewrites every DtmDeviceType node. Before loading, m_DtmDeviceTypes is an empty
' array, so CreateXML produces no device elements.
Imports System.IO
Imports System.Globalization
Imports MIDETRA.DTM.Global.Tracing


''' <summary>
   ''' General DTM information class which is filled from the data model.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CRTDtmInformation
       ''' <summary>
       ''' Basic DTM record, set by LoadInformationFromDataModel and read through the Dtm*
       ''' properties when CreateXML fills the template.
       ''' </summary>
       Private m_DtmInfo As RTDtmInfo
       ''' <summary>
       ''' Starts as an empty array rather than Nothing, so CreateXML before loading joins zero
       ''' elements into an empty DTMDeviceInfo text.
       ''' </summary>
       Private m_DtmDeviceTypes() As CRTDtmInit = New CRTDtmInit() {}
	''' <summary>
	''' Replaces the LanguageID FDT-defined variables in the XML-frag with the current language ID
	''' </summary>
       ''' <param name="aXmlFrag">The generated message</param>
	''' <param name="aRTContext">The current context of the generation</param>
       Public Shared Sub SupplyLanguageFormVariables(ByRef aXmlFrag As String, ByVal aRTContext As CRTContext)
           ' Fills the language placeholders of a fragment from the context's current language ID;
           ' it works on any fragment because the string is passed ByRef.
           Dim myXmlHelpers As CRTXmlHelpers
           Dim liLanguageId As Integer

           myXmlHelpers = aRTContext.XmlHelpers
           liLanguageId = aRTContext.CurrentLanguageId
           ' Right(…, 4) keeps only the last four characters of the hex text of the ID, so for
           ' 1031 (hex 407) the tag gets a value ending in 407, padded to four places if the hex
           ' text is padded.
           myXmlHelpers.ReplaceXMLFormTag(aXmlFrag, "LanguageId", Microsoft.VisualBasic.Right(CRTConvStr.GetIntegerHexStr(liLanguageId), 4), True)

           ' The CultureInfo constructor throws for an ID that .NET does not know, and nothing
           ' here catches that.
           Dim myCulture As CultureInfo = New CultureInfo(liLanguageId)
           ' A specific culture is replaced by its parent, the neutral culture: 1031 (de-DE)
           ' becomes 7 (de), so PrimaryLanguageId is taken from 7; invariant and neutral cultures
           ' keep their own ID.
           If myCulture.LCID <> CultureInfo.InvariantCulture.LCID AndAlso Not myCulture.IsNeutralCulture Then
               liLanguageId = myCulture.Parent.LCID
           End If
           ' Only the last three hex characters are kept for the primary language.
           myXmlHelpers.ReplaceXMLFormTag(aXmlFrag, "PrimaryLanguageId", Microsoft.VisualBasic.Right(CRTConvStr.GetIntegerHexStr(liLanguageId), 3), True)

           ' Uses the culture built from the original ID, not the parent ID computed above.
           myXmlHelpers.ReplaceXMLFormTag(aXmlFrag, "ThreeLetterISOLanguageName", myCulture.ThreeLetterISOLanguageName, True)
           myXmlHelpers = Nothing
       End Sub

       ''' <summary>
       ''' Substitutes the XMLDataPath and AppPath placeholders with the helper's paths; CreateXML
       ''' calls it after the device elements are inserted, so placeholders inside those elements
       ''' are replaced as well.
       ''' </summary>
       Public Shared Sub SupplyPathFormVariables(ByRef aXmlFrag As String, ByVal aRTContext As CRTContext)
           Dim myXmlHelpers As CRTXmlHelpers

           myXmlHelpers = aRTContext.XmlHelpers
           myXmlHelpers.ReplaceXMLFormTag(aXmlFrag, "XMLDataPath", myXmlHelpers.XMLFormPath, True)
           myXmlHelpers.ReplaceXMLFormTag(aXmlFrag, "AppPath", myXmlHelpers.AppPath, True)
           myXmlHelpers = Nothing
       End Sub

	''' <summary>
	''' Create the XML output for the DtmInfo element
	''' </summary>
	''' <param name="RTContext">The current runtime enviroment with DTM interface number, tracer object</param>
	''' <returns>DtmInfo node, including Dtm and Device part as XML</returns>
       Public Function CreateXML(ByVal RTContext As CRTContext) As String
           ' Stays empty when an ApplicationException interrupts generation, so callers receive an
           ' empty string instead of a partial fragment.
           Dim lsXmlString As String = String.Empty
           Try
               Dim myXmlHelpers As CRTXmlHelpers
               Dim lsXmlFrag As String
               Dim lbFdt12 As Boolean
               Dim lsDeviceTypeInfoXml As String
               Dim lsDeviceTypeInfoArray() As String
               Dim liIndex As Integer

               myXmlHelpers = RTContext.XmlHelpers
               lsXmlFrag = myXmlHelpers.GetInstanceXMLForm("DTMInfo", True, Nothing)

               ' Whether the version set includes FDT 1.2.1 decides both how FillIntoXMLFrag
               ' writes the version data and whether the device-type nodes are transformed further
               ' down.
               lbFdt12 = RTContext.DtmInterface.DtmFdtVersion.Includes(CRTFdtVersionInfo.FdtVersion121)
               RTContext.DtmInterface.DtmFdtVersion.FillIntoXMLFrag(lsXmlFrag, RTContext.XmlHelpers, lbFdt12)

               ' insert the FDT-defined dynamic variables into the xml frag and create the xml dom
               myXmlHelpers.ReplaceXMLFormTag(lsXmlFrag, "DTMName", DtmName, True)
               myXmlHelpers.ReplaceXMLFormTag(lsXmlFrag, "DTMVendor", DtmVendor, True)
               myXmlHelpers.ReplaceXMLFormTag(lsXmlFrag, "DTMVersion", DtmVersion, True)
               myXmlHelpers.ReplaceXMLFormTag(lsXmlFrag, "DTMDate", DtmDate, True)

               myXmlHelpers.ReplaceXMLFormTag(lsXmlFrag, "DTMDescriptor", DtmDescriptor, True)

               ' now create the Device Info
               lsDeviceTypeInfoXml = Nothing
               If Not m_DtmDeviceTypes Is Nothing Then
                   ' fill all device type elements by looping over the devices
                   ReDim lsDeviceTypeInfoArray(m_DtmDeviceTypes.Length - 1)
                   ' One element per device type, in the order they were loaded, joined with
                   ' newlines; an empty device array yields an empty string.
                   For liIndex = 0 To lsDeviceTypeInfoArray.Length - 1
                       lsDeviceTypeInfoArray(liIndex) = m_DtmDeviceTypes(liIndex).CreateDtmDeviceTypeElementXML(RTContext)
                   Next
                   lsDeviceTypeInfoXml = String.Join(System.Environment.NewLine, lsDeviceTypeInfoArray)
               End If
               ' Unlike the other replacements, this call passes False for the last argument,
               ' because the value is a block of generated XML rather than a single text value.
               myXmlHelpers.ReplaceXMLFormTag(lsXmlFrag, "DTMDeviceInfo", lsDeviceTypeInfoXml, False)

               'Replace the AppPath and the XMLFormPath variable in literals in the DtmInfo frag
               SupplyPathFormVariables(lsXmlFrag, RTContext)

               ' Runs on the complete fragment, after every tag has been replaced, so it also sees
               ' the content of the inserted device elements.
               CRTExtResolver.ResolveReferences(RTContext, lsXmlFrag, "DTMInformation")

               Dim myDocument As System.Xml.XmlDocument
               ' For non-1.2.1 DTMs the text is parsed into a DOM, each DtmDeviceType found under
               ' DtmInfo is handed to CRTDtmInit for rewriting, and the result is serialized back
               ' with OuterXml.
               If Not lbFdt12 Then
                   'transform to FDT 1.2 schema
                   myDocument = myXmlHelpers.CreateDocFromXML(lsXmlFrag, True)

                   ' The "//" step matches DtmDeviceType nodes at any depth below DtmInfo, using
                   ' the dtmi and fdt namespace prefixes.
                   For Each devTypeNode As System.Xml.XmlNode In myXmlHelpers.SelectNodes(myDocument.DocumentElement, "dtmi:DtmInfo//fdt:DtmDeviceType", Nothing, True)
                       CRTDtmInit.TransformToFdt12DtmDeviceTypeElement(RTContext, devTypeNode)
                   Next
                   lsXmlFrag = myDocument.OuterXml
               End If

               myXmlHelpers = Nothing
               lsXmlString = lsXmlFrag


           Catch myException As ApplicationException
               ' Only ApplicationException is caught here; any other exception propagates to the
               ' caller, while this one is logged with the dictionary text plus the exception
               ' message.
               lsXmlString = String.Empty
               RTContext.LogErrorMessage(Me.GetType.FullName + ": " + RTContext.GetRuntimeDictionaryMessage("xml_create_error") + Environment.NewLine + Environment.NewLine + myException.Message)
           End Try
           Return lsXmlString
       End Function

	''' <summary>
	''' Create this DtmInformation structure from the data model 
	''' </summary>
	Public Sub LoadInformationFromDataModel(ByVal aRTContext As CRTContext)
           ' Everything this method stores comes from the data model's DtmInformation.
           Dim myDtmInfo As IRTDtmInformation = aRTContext.DataModel.DtmInformation
           Dim myDeviceTypes() As CRTDtmInit

		' first the basic DTM info
		m_DtmInfo = myDtmInfo.GetDtmInfo

		' now enumerate available device types
		' fill DeviceInfoCol by using plugin-defined function
           Dim myDeviceVersions() As RTDeviceVersionInfo = myDtmInfo.GetDeviceVersions

           ' ReDim to Length - 1 gives a zero-length array when the data model reports no device
           ' versions, so the loop is skipped and no device types are stored.
           ReDim myDeviceTypes(myDeviceVersions.Length - 1)
           Dim myDeviceVersion As RTDeviceVersionInfo

           For n As Integer = 0 To myDeviceTypes.Length - 1
               myDeviceTypes(n) = New CRTDtmInit()
               With myDeviceTypes(n)
                   myDeviceVersion = myDeviceVersions(n)
                   .ManufacturerId = myDeviceVersion.manufacturerId
                   .DeviceTypeId = myDeviceVersion.deviceTypeId
                   ' The optional text values are turned into Nothing when they are empty.
                   .SubDeviceType = CRTConvStr.EmptyStringToNothing(myDeviceVersion.subDeviceType)
                   .DeviceTypeInformation = CRTConvStr.EmptyStringToNothing(myDeviceVersion.deviceTypeInformation)
                   .DeviceTypeInformationPath = CRTConvStr.EmptyStringToNothing(myDeviceVersion.deviceTypeInformationPath)
                   ' A relative path gets a "..\" prefix, so "Docs\Type.xml" becomes
                   ' "..\Docs\Type.xml"; rooted paths, paths with invalid characters, and Nothing
                   ' or empty paths are left as they are.
                   If .DeviceTypeInformationPath <> "" AndAlso _
                   .DeviceTypeInformationPath.IndexOfAny(Path.InvalidPathChars) < 0 AndAlso Not Path.IsPathRooted(.DeviceTypeInformationPath) Then
                       .DeviceTypeInformationPath = "..\" & .DeviceTypeInformationPath
                   End If
                   .DtmDevTypeID = myDeviceVersion.deviceTypeGuid.ToString
                   Try
                       ' A version that CLng cannot convert is only reported as a warning; the
                       ' property keeps whatever the new CRTDtmInit holds, and loading continues.
                       .DtmDevTypeIDVersion = CLng(myDeviceVersion.deviceTypeVersion)
                   Catch mye As Exception
                       aRTContext.Tracer.ReportMessage(String.Format("Invalid device type ID version '{0}'", myDeviceVersion.deviceTypeVersion), ITracer.RTSeverity.Warning)
                   End Try
                   .CurrentDataSetFormat.ID = myDeviceVersion.deviceTypeDatasetGuid.ToString()
                   If Not myDeviceVersion.deviceTypeSupportedDatasetGuids Is Nothing Then
                       ' The array is sized to the GUID count; when the list is Nothing,
                       ' SupportedDataSetFormats is left as the constructor set it.
                       .SupportedDataSetFormats = New CRTDtmInit.RTDataSetFormat(myDeviceVersion.deviceTypeSupportedDatasetGuids.Length - 1) {}
                       For l As Integer = 0 To myDeviceVersion.deviceTypeSupportedDatasetGuids.Length - 1
                           .SupportedDataSetFormats(l).ID = myDeviceVersion.deviceTypeSupportedDatasetGuids(l).ToString()
                       Next
                   End If
                   .ClassificationId = myDeviceVersion.deviceClassification
                   .DeviceName = myDeviceVersion.deviceName
                   .DeviceVendor = myDeviceVersion.deviceVendor
                   .DeviceVersion = myDeviceVersion.deviceVersion
                   .DeviceDescriptor = CRTConvStr.EmptyStringToNothing(myDeviceVersion.deviceDescriptor)
                   Try
                       ' Parsing uses the invariant culture so the result does not depend on the
                       ' machine's regional settings; an unparsable value is logged as a warning
                       ' and leaves DeviceDate unchanged.
                       If String.IsNullOrEmpty(myDeviceVersion.deviceDate) Then
                           .DeviceDate = Nothing
                       Else
                           .DeviceDate = Date.Parse(myDeviceVersion.deviceDate, CultureInfo.InvariantCulture)
                       End If
                   Catch mye As Exception
                       aRTContext.Tracer.ReportMessage(String.Format("Invalid device type date '{0}'", myDeviceVersion.deviceDate), ITracer.RTSeverity.Warning)
                   End Try
                   ' A non-empty icon path becomes a one-element array in the dgsDevice state; an
                   ' empty or missing path sets DeviceIcons to Nothing, and the bitmap below
                   ' follows the same rule.
                   If myDeviceVersion.deviceIcon <> "" Then
                       Dim lDevImage As CRTDtmInit.RTDeviceImage = Nothing
                       With lDevImage
                           .GraphicState = CRTDtmInit.RTDeviceImage.RTDeviceGraphicState.dgsDevice
                           .Path = myDeviceVersion.deviceIcon
                       End With
                       .DeviceIcons = New CRTDtmInit.RTDeviceImage() {lDevImage}
                   Else
                       .DeviceIcons = Nothing
                   End If
                   If myDeviceVersion.deviceImage <> "" Then
                       Dim lDevImage As CRTDtmInit.RTDeviceImage = Nothing
                       With lDevImage
                           .GraphicState = CRTDtmInit.RTDeviceImage.RTDeviceGraphicState.dgsDevice
                           .Path = myDeviceVersion.deviceImage
                       End With
                       .DeviceBitmaps = New CRTDtmInit.RTDeviceImage() {lDevImage}
                   Else
                       .DeviceBitmaps = Nothing
                   End If

                   ''added for Busobject categorytype
                   If myDeviceVersion.ProtocolInfo.Name <> "" Then
                       ' At most one bus category is recorded per device type, with its GUID in
                       ' invariant upper case; a supported protocol maps to dcmtSupported, any
                       ' other to dcmtRequired.
                       ReDim .BusCategoryObjects(0)
                       .BusCategoryObjects(0).BusCategoryGUID = myDeviceVersion.ProtocolInfo.Id.ToString().ToUpperInvariant()
                       .BusCategoryObjects(0).BusCategoryName = myDeviceVersion.ProtocolInfo.Name
                       Dim lCategorytype As CRTDtmInit.RTBusCategory.RTDTMCommunicationType
                       If myDeviceVersion.ProtocolInfo.Supported Then
                           lCategorytype = CRTDtmInit.RTBusCategory.RTDTMCommunicationType.dcmtSupported
                       Else
                           lCategorytype = CRTDtmInit.RTBusCategory.RTDTMCommunicationType.dcmtRequired
                       End If
                       .BusCategoryObjects(0).CommunicationTypes = lCategorytype
                   End If

                   ' handle device type documents here
                   If Not myDeviceVersion.Documents Is Nothing Then
                       ' Each data-model document becomes one DtmDocument; a missing
                       ' classification defaults to "help" and a language ID of zero or less
                       ' becomes 0.
                       ReDim .DtmDocuments(myDeviceVersion.Documents.Length - 1)
                       For l As Integer = 0 To myDeviceVersion.Documents.Length - 1
                           With myDeviceVersion.Documents(l)
                               myDeviceTypes(n).DtmDocuments(l).Label = .Label
                               If .documentClassification <> "" Then
                                   myDeviceTypes(n).DtmDocuments(l).Classification = .documentClassification
                               Else
                                   myDeviceTypes(n).DtmDocuments(l).Classification = "help"
                               End If
                               If .LanguageId > 0 Then
                                   myDeviceTypes(n).DtmDocuments(l).LanguageId = .LanguageId
                               Else
                                   myDeviceTypes(n).DtmDocuments(l).LanguageId = 0 'Language Id is optional, language neutral as default
                               End If

                               ' A web link takes precedence over the file name; otherwise the
                               ' type comes from the extension, compared in lower case, so
                               ' "Setup.EXE" gives docTypeExe and "Manual.pdf" gives docTypeFile.
                               Dim doc As String = .GetAsWebLink
                               Dim retType As CRTDtmInit.RTDtmDocument.RTDtmDocumentType
                               If doc <> "" Then
                                   myDeviceTypes(n).DtmDocuments(l).FileOrUrl = doc
                                   retType = CRTDtmInit.RTDtmDocument.RTDtmDocumentType.docTypeUrl
                               Else
                                   myDeviceTypes(n).DtmDocuments(l).FileOrUrl = .FileOrUrl
                                   Dim ext As String = Path.GetExtension(.FileOrUrl).ToLower(CultureInfo.InvariantCulture)
                                   If ext = ".exe" Then
                                       retType = CRTDtmInit.RTDtmDocument.RTDtmDocumentType.docTypeExe
                                   Else
                                       retType = CRTDtmInit.RTDtmDocument.RTDtmDocumentType.docTypeFile
                                   End If

                               End If

                               myDeviceTypes(n).DtmDocuments(l).Type = retType
                           End With
                       Next
                   End If
                   ' The same DTM language list is fetched again for each device type.
                   .LanguageIds = myDtmInfo.GetDtmLanguages()
               End With

           Next

           ' The field is replaced only after every device type has been built, so an exception
           ' during the loop leaves the previous array in place.
           m_DtmDeviceTypes = myDeviceTypes
	End Sub

	''' <summary>
	''' Name of the DTM.
	''' </summary>
	Public ReadOnly Property DtmName() As String
           Get
               ' Returned as stored, so it may be Nothing, whereas vendor, version and descriptor
               ' map Nothing to an empty string.
               Return m_DtmInfo.DtmName
           End Get
	End Property

	''' <summary>
	''' Vendor of the DTM.
	''' </summary>
	Public ReadOnly Property DtmVendor() As String
           Get
               Return CRTConvStr.NothingToEmptyString(m_DtmInfo.DtmVendor)
           End Get
	End Property

	''' <summary>
	''' Version of the DTM.
	''' </summary>
	Public ReadOnly Property DtmVersion() As String
           Get
               Return CRTConvStr.NothingToEmptyString(m_DtmInfo.DtmVersion)
           End Get
	End Property

	''' <summary>
	''' Unique ID of the DTM.
	''' </summary>
	Public ReadOnly Property DtmId() As Guid
           Get
               Return m_DtmInfo.DtmId
           End Get
	End Property

	''' <summary>
	''' Date/Time of the create date of the DTM.
	''' </summary>
	Public ReadOnly Property DtmDate() As Date
           Get
               Return m_DtmInfo.DtmDate
           End Get
	End Property

	''' <summary>
	''' Description of the DTM.
	''' </summary>
	Public ReadOnly Property DtmDescriptor() As String
           Get
               Return CRTConvStr.NothingToEmptyString(m_DtmInfo.DtmDescriptor)
           End Get
       End Property

	''' <summary>
	''' Returns a collection of devices that are runtime-managed by this DTM.
	''' </summary>
	Public ReadOnly Property DtmDeviceTypes() As CRTDtmInit()
           Get
               ' Returns the field's array reference itself, so element changes made by a caller
               ' are seen by later CreateXML calls.
               Return m_DtmDeviceTypes
           End Get
       End Property
       
   End Class
