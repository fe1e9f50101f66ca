''' <summary>
''' The DTM itself, as its data model gives it.
''' </summary>
Public Structure RTDtmInfo
    Public DtmName As String
    Public DtmVendor As String
    Public DtmVersion As String
    Public DtmDescriptor As String
    Public DtmId As Guid
    Public DtmDate As Date
End Structure
