''' <summary>
''' One device type of the DTM, loaded by CRTDtmInformation.LoadInformationFromDataModel.
''' </summary>
Public Class CRTDtmInit

    Public Structure RTDataSetFormat
        Public ID As String
    End Structure

    Public Structure RTDeviceImage
        Public Enum RTDeviceGraphicState As Integer
            dgsDevice
        End Enum

        Public GraphicState As RTDeviceGraphicState
        Public Path As String
    End Structure

    Public Structure RTBusCategory
        Public Enum RTDTMCommunicationType As Integer
            dcmtSupported
            dcmtRequired
        End Enum

        Public BusCategoryGUID As String
        Public BusCategoryName As String
        Public CommunicationTypes As RTDTMCommunicationType
    End Structure

    Public Structure RTDtmDocument
        Public Enum RTDtmDocumentType As Integer
            docTypeFile
            docTypeExe
            docTypeUrl
        End Enum

        Public Label As String
        Public Classification As String
        Public Help As String
        Public FileOrUrl As String
        ''' <summary>
        ''' The LCID of the document's language; 0 for a language neutral document.
        ''' </summary>
        Public LanguageId As Integer
        Public Type As RTDtmDocumentType
    End Structure

    Public ManufacturerId As String
    Public DeviceTypeId As String
    Public SubDeviceType As String
    Public DeviceTypeInformation As String
    Public DeviceTypeInformationPath As String
    Public DtmDevTypeID As String
    Public DtmDevTypeIDVersion As Long
    Public ClassificationId As String
    Public DeviceName As String
    Public DeviceVendor As String
    Public DeviceVersion As String
    Public DeviceDescriptor As String
    Public DeviceDate As Date
    Public CurrentDataSetFormat As RTDataSetFormat
    Public SupportedDataSetFormats As RTDataSetFormat()
    Public DeviceIcons As RTDeviceImage()
    Public DeviceBitmaps As RTDeviceImage()
    Public BusCategoryObjects As RTBusCategory()
    Public DtmDocuments As RTDtmDocument()
    Public LanguageIds As Integer()

    ''' <summary>
    ''' The DtmDeviceType element of this device type: the DTMDeviceType form filled from the
    ''' fields, each list entry written once. A value Nothing drops its attribute.
    ''' </summary>
    Public Function CreateDtmDeviceTypeElementXML(ByVal aRTContext As CRTContext) As String
        Dim myXmlHelpers As CRTXmlHelpers = aRTContext.XmlHelpers
        Dim sXml As String = myXmlHelpers.GetInstanceXMLForm("DTMDeviceType", True, Nothing)

        With myXmlHelpers
            .ProcessXMLFormTagAttribute(sXml, "DevManufacturerId", ManufacturerId)
            .ProcessXMLFormTagAttribute(sXml, "DevDeviceTypeId", DeviceTypeId)
            .ProcessXMLFormTagAttribute(sXml, "DevSubDeviceType", SubDeviceType)
            .ProcessXMLFormTagAttribute(sXml, "DevTypeInformation", DeviceTypeInformation)
            .ProcessXMLFormTagAttribute(sXml, "DevTypeInformationPath", DeviceTypeInformationPath)
            .ProcessXMLFormTagAttribute(sXml, "DevClassificationId", ClassificationId)
            .ProcessXMLFormTagAttribute(sXml, "DevTypeUUID", DtmDevTypeID)
            .ProcessXMLFormTagAttribute(sXml, "DevTypeUUIDVersion", DtmDevTypeIDVersion)
            .ProcessXMLFormTagAttribute(sXml, "DevName", DeviceName)
            .ProcessXMLFormTagAttribute(sXml, "DevVendor", DeviceVendor)
            .ProcessXMLFormTagAttribute(sXml, "DevVersion", DeviceVersion)
            .ProcessXMLFormTagAttribute(sXml, "DevDescriptor", DeviceDescriptor)
            ' A date that was not given is Nothing, and drops its attribute too.
            .ProcessXMLFormTagAttribute(sXml, "DevDate", If(DeviceDate = Nothing, Nothing, CObj(DeviceDate)))
            .ProcessXMLFormTagAttribute(sXml, "DevCurrentDataSet", CurrentDataSetFormat.ID)

            Dim lSupportedIds As String() = Nothing
            If SupportedDataSetFormats IsNot Nothing Then
                lSupportedIds = Array.ConvertAll(SupportedDataSetFormats, Function(aFormat) aFormat.ID)
            End If
            .ProcessXMLFormTagElementList(sXml, "DevSupportedDataSet", lSupportedIds)
            .ProcessXMLFormTagElementList(sXml, "DevLanguageId", LanguageIds)

            ProcessImageList(myXmlHelpers, sXml, "DevIcon", DeviceIcons)
            ProcessImageList(myXmlHelpers, sXml, "DevBitmap", DeviceBitmaps)
            ProcessTemplateList(myXmlHelpers, sXml, "DevBusCategoryId", BusCategoryObjects, _
                Function(sEntry As String, lCategory As RTBusCategory)
                    .ProcessXMLFormTagAttribute(sEntry, "DevBusCategoryId", lCategory.BusCategoryGUID)
                    .ProcessXMLFormTagAttribute(sEntry, "DevBusCategoryName", lCategory.BusCategoryName)
                    .ReplaceXMLFormTag(sEntry, "DevBusCommunicationType", GetSchemaName(lCategory.CommunicationTypes, "dcmt"), True)
                    Return sEntry
                End Function)
            ProcessTemplateList(myXmlHelpers, sXml, "DevDocLabel", DtmDocuments, _
                Function(sEntry As String, lDocument As RTDtmDocument)
                    .ProcessXMLFormTagAttribute(sEntry, "DevDocLabel", lDocument.Label)
                    .ProcessXMLFormTagAttribute(sEntry, "DevDocClassification", lDocument.Classification)
                    .ReplaceXMLFormTag(sEntry, "DevDocType", GetSchemaName(lDocument.Type, "docType"), True)
                    ' A language neutral document has no language id.
                    .ProcessXMLFormTagAttribute(sEntry, "DevDocLanguageId", If(lDocument.LanguageId = 0, Nothing, CObj(lDocument.LanguageId)))
                    .ProcessXMLFormTagAttribute(sEntry, "DevDocPath", lDocument.FileOrUrl)
                    Return sEntry
                End Function)
        End With
        Return sXml
    End Function

    ''' <summary>
    ''' Rewrites a DtmDeviceType element in place for the FDT 1.2 schema, which has no data set
    ''' formats and no document classification.
    ''' </summary>
    Public Shared Sub TransformToFdt12DtmDeviceTypeElement(ByVal aRTContext As CRTContext, ByVal aNode As XmlNode)
        Dim lNodes As XmlNodeList = aRTContext.XmlHelpers.SelectNodes(aNode, "fdt:CurrentDataSetFormat | fdt:SupportedDataSetFormat | fdt:Document/@classification", Nothing, True)
        For Each lNode As XmlNode In lNodes.Cast(Of XmlNode)().ToArray()
            If TypeOf lNode Is XmlAttribute Then
                DirectCast(lNode, XmlAttribute).OwnerElement.RemoveAttributeNode(DirectCast(lNode, XmlAttribute))
            Else
                aNode.RemoveChild(lNode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The documents of the context's current language and, when abIncludeNeutral, the language
    ''' neutral ones (LanguageId 0).
    ''' </summary>
    Public Function GetMatchingDocuments(ByVal aRTContext As CRTContext, ByVal abIncludeNeutral As Boolean) As RTDtmDocument()
        If DtmDocuments Is Nothing Then
            Return Nothing
        End If
        Return Array.FindAll(DtmDocuments, Function(aDocument) aDocument.LanguageId = aRTContext.CurrentLanguageId OrElse (abIncludeNeutral AndAlso aDocument.LanguageId = 0))
    End Function

    ''' <summary>
    ''' Writes the template element that carries aTag once per entry, filled by aFill, where the
    ''' template stood; Nothing writes none.
    ''' </summary>
    Private Shared Sub ProcessTemplateList(Of T)(ByVal aXmlHelpers As CRTXmlHelpers, ByRef aXml As String, ByVal aTag As String, ByVal aEntries As T(), ByVal aFill As Func(Of String, T, String))
        Dim nPos As Integer = -1
        Dim sTemplate As String = aXmlHelpers.ExtractXMLFormTaggedElement(aXml, aTag, nPos)
        If aEntries IsNot Nothing Then
            aXml = aXml.Insert(nPos, String.Concat(Array.ConvertAll(aEntries, Function(aEntry) aFill(sTemplate, aEntry))))
        End If
    End Sub

    ''' <summary>
    ''' Writes the image template, whose tags start with aTagPrefix, once per image.
    ''' </summary>
    Private Shared Sub ProcessImageList(ByVal aXmlHelpers As CRTXmlHelpers, ByRef aXml As String, ByVal aTagPrefix As String, ByVal aImages As RTDeviceImage())
        ProcessTemplateList(aXmlHelpers, aXml, aTagPrefix & "Path", aImages, _
            Function(sEntry As String, lImage As RTDeviceImage)
                aXmlHelpers.ReplaceXMLFormTag(sEntry, aTagPrefix & "State", GetSchemaName(lImage.GraphicState, "dgs"), True)
                aXmlHelpers.ProcessXMLFormTagAttribute(sEntry, aTagPrefix & "Path", lImage.Path)
                Return sEntry
            End Function)
    End Sub

    ''' <summary>
    ''' The schema's name of an enum value: its name after the prefix, starting in lower case
    ''' ("dcmtSupported" gives "supported").
    ''' </summary>
    Private Shared Function GetSchemaName(ByVal aValue As [Enum], ByVal aPrefix As String) As String
        Dim sName As String = aValue.ToString().Substring(aPrefix.Length)
        Return Char.ToLowerInvariant(sName(0)) & sName.Substring(1)
    End Function

End Class
