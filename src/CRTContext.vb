Imports MIDETRA.DTM.Global.Tracing

''' <summary>
''' The context of one DTM instance, created and set up by the DTM: its paths and forms, language,
''' FDT interface, data model, tracer and the device type it runs.
''' </summary>
Public Class CRTContext

    Public Property XmlHelpers As CRTXmlHelpers
    ''' <summary>
    ''' The LCID of the current language.
    ''' </summary>
    Public Property CurrentLanguageId As Integer
    Public Property DtmInterface As CRTDtmInterface
    Public Property DataModel As IRTDataModel
    Public Property Tracer As ITracer
    ''' <summary>
    ''' The device type this DTM instance runs, one of CRTDtmInformation.DtmDeviceTypes.
    ''' </summary>
    Public Property DtmDeviceInfo As CRTDtmInit

    Public Sub LogErrorMessage(ByVal aMessage As String)
        Tracer.ReportMessage(aMessage, ITracer.RTSeverity.Error)
    End Sub

    ''' <summary>
    ''' The entry aKey of the runtime dictionary; an unknown key returns the key.
    ''' </summary>
    Public Function GetRuntimeDictionaryMessage(ByVal aKey As String) As String
        Dim lDictionary As XmlDocument = XmlHelpers.CreateDocFromXML(XmlHelpers.GetInstanceXMLForm("RuntimeDictionary", False, "<RuntimeDictionary/>"), False)
        If lDictionary IsNot Nothing Then
            For Each lEntry As XmlElement In lDictionary.GetElementsByTagName("Entry")
                If lEntry.GetAttribute("key") = aKey Then
                    Return lEntry.InnerText
                End If
            Next
        End If
        Return aKey
    End Function

End Class
