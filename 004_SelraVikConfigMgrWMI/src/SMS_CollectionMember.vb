' Abstract base for collection member records, keyed by the integer ResourceID and holding domain,
' name, client and assignment flags, resource type and site code.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Script.Serialization

Public MustInherit Class SMS_CollectionMember
    Inherits SMS_BaseClass

    Public Property Domain As String
    Public Property IsAssigned As Boolean
    Public Property IsClient As Boolean
    Public Property IsDirect As Boolean
    Public Property Name As String


    <Key>
    Public Property ResourceID As Integer

    Public Property ResourceType As SMS_ResourceMap.enuResourceType

    ''' <summary>
    ''' StringLength(3) allows SiteCode at most three characters when it is validated.
    ''' </summary>
    <StringLength(3)>
    Public Property SiteCode As String

    Public Property SMSID As String

End Class
