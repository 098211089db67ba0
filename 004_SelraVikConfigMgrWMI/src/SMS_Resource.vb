' Base resource type that holds only ResourceID; no property here carries the Key attribute.
Imports SelraVik.ConfigMgr.WMI.Core

Public Class SMS_Resource
    Inherits SMS_BaseClass

    Public Property ResourceID As Integer

End Class
