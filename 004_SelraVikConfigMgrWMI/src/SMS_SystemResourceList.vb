' Plain auto-property record on SMS_BaseClass, without logic.
Imports System.ComponentModel.DataAnnotations

Public Class SMS_SystemResourceList
    Inherits SMS_BaseClass

#Region "Public Properties"

    ''' <summary>
    ''' NALPath, ResourceType, RoleName and SiteCode form the composite key; the two server names
    ''' are not key parts.
    ''' </summary>
    <KeyAttribute()>
    Public Property NALPath() As String

    <KeyAttribute()>
    Public Property ResourceType() As String

    <KeyAttribute()>
    Public Property RoleName() As String

    Public Property ServerName() As String
    Public Property ServerRemoteName() As String

    <KeyAttribute()>
    Public Property SiteCode() As String


#End Region

End Class
