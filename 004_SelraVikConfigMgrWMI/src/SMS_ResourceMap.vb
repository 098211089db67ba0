' Describes a resource-type mapping row that inherits SMS_BaseClass and is keyed by ResourceType.
Imports SelraVik.WMI
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Public Class SMS_ResourceMap
    Inherits SMS_BaseClass

    ''' <summary>
    ''' Values start at 2, so an unset ResourceType holds 0, which names no member.
    ''' </summary>
    Public Enum enuResourceType
        <Description("Unknown")> SMS_R_UnknownSystem = 2
        <Description("User Group")> SMS_R_UserGroup = 3
        <Description("User")> SMS_R_User = 4
        <Description("System")> SMS_R_System = 5
        <Description("IP Network")> SMS_R_IPNetwork = 6
    End Enum

    Public Property DisplayName As String
    Public Property ResourceClassName As String
    <Key> Public Property ResourceType As enuResourceType

End Class
