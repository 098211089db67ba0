' Association pairing an advertisement with a package through two string properties.
Imports Microsoft.VisualBasic
Imports SelraVik.ConfigMgr.WMI.Core

Public Class SMS_PackageToAdvert_a
    Inherits SMS_BaseAssociation

    Public Property advert As String
    Public Property package As String

End Class
