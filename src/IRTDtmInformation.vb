''' <summary>
''' What the DTM tells of itself and of its device types; implemented by the DTM.
''' </summary>
Public Interface IRTDtmInformation
    Function GetDtmInfo() As RTDtmInfo
    Function GetDeviceVersions() As RTDeviceVersionInfo()
    ''' <summary>
    ''' The LCIDs of the languages the DTM supports.
    ''' </summary>
    Function GetDtmLanguages() As Integer()
End Interface
