''' <summary>
''' CCM_SoftwareDistribution WMI Class
''' </summary>
Public Class CCM_SoftwareDistribution

    ''' <summary>
    ''' All ten properties are plain Strings with no validation, and any one never assigned stays
    ''' Nothing, so code reading them must allow for that.
    ''' </summary>
    Public Property ADV_AdvertisementID() As String
    Public Property PKG_PackageID() As String
    Public Property PKG_Name() As String
    Public Property PKG_Manufacturer() As String
    Public Property PKG_Version() As String
    Public Property PKG_SourceVersion() As String
    Public Property PKG_Language() As String
    Public Property PRG_ProgramID() As String
    Public Property PRG_ProgramName() As String
    Public Property PRG_CommandLine() As String

End Class
