' Models for listing and editing role records. The list model pairs the roles with an
' AccessLevelSet. Each role implements IIdentity with a resource type label, and its display name
' is the Role text itself.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

''' <summary>
''' Model class to display/edit Database Role details.
''' </summary>
''' <remarks></remarks>
Public Class RoleDetailsListModel
    Public Property AccessLevelSet As AccessLevelSet
    ''' <summary>
    ''' Each role also carries its own AccessLevelSet.
    ''' </summary>
    Public Property Roles As IList(Of RoleDetailsModel)

End Class

''' <summary>
''' Model class to display/edit Database Role details.
''' </summary>
''' <remarks></remarks>
Public Class RoleDetailsModel
    Implements IIdentity

    <HiddenInput()>
    <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property ID As Integer Implements IIdentity.ID

    <LocalizedDisplayName("Type", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public ReadOnly Property Type As String Implements IIdentity.Type
        Get
            Return MyRes.MDTResources.Role
        End Get
    End Property

    <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public ReadOnly Property Name As String Implements IIdentity.Name
        Get
            ' The display name is the raw Role value, so renaming a role changes its name at once.
            Return Role
        End Get
    End Property

    ''' <summary>
    ''' An empty role name fails validation with the Required message from ValidationStrings.
    ''' </summary>
    <LocalizedDisplayName("Role", NameResourceType:=GetType(MyRes.MDTResources))>
    <Required(ErrorMessageResourceName:="Required", ErrorMessageResourceType:=GetType(MyRes.ValidationStrings))>
    Public Property Role As String
    Public Property AccessLevelSet As AccessLevelSet

End Class
