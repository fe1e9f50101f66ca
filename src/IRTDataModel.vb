''' <summary>
''' The DTM's data model, implemented by the DTM that uses this runtime.
''' </summary>
Public Interface IRTDataModel
    ReadOnly Property DtmInformation As IRTDtmInformation
    Function GetDtmFunctions() As CRTDtmFunctionInfo
End Interface
