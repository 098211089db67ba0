''' <summary>
''' The access levels one user holds on one identity, per configuration area, as AccessService
''' combines them from the user's access roles. Extended tells whether enhanced security is on;
''' GroupID is the settings group of the roles (-1 with enhanced security off).
''' </summary>
Public Class AccessLevelSet
    Public Property IdentityType As String
    Public Property IdentityID As Integer
    Public Property GroupID As Integer
    Public Property Extended As Boolean

    Public Property Details As AccessService.AccessLevel
    Public Property Gateways As AccessService.AccessLevel
    Public Property Settings As AccessService.AccessLevel
    Public Property Applications As AccessService.AccessLevel
    Public Property Roles As AccessService.AccessLevel
    Public Property Packages As AccessService.AccessLevel
    Public Property Administrators As AccessService.AccessLevel
End Class
