' Describes a system-resource-use site-control item with a role name, inbox root, NAL path and
' type, and embedded properties.
Imports System.Management
Imports SelraVik.WMI

Public Class SMS_SCI_SysResUse
    Inherits SMS_SiteControlItem

    Public Property InboxRoot As String
    Public Property NALPath As String
    Public Property NALType As String
    Public Property NetworkOSPath As String
    Public Property PropLists As SMS_EmbeddedPropertyList()
    Public Property Props As SMS_EmbeddedProperty()
    Public Property RoleName As String

End Class
