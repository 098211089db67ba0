' Describes one access role for its details and edit views. It holds the role's name, type, seven
' Byte access levels, a default flag and the group it belongs to. UIHint attributes route the
' type, the access levels and the group to custom templates, while the group's name and
' description are left out of scaffolding.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class AccessRoleDetailsModel

#Region "Properties"

        <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
        <HiddenInput()>
        <ScaffoldColumn(False)>
        Public Property ID() As Int32

        ''' <summary>
        ''' Required uses the ValidationStrings resource for its message, so a blank Name fails
        ''' validation with localized text.
        ''' </summary>
        <Required(ErrorMessageResourceType:=GetType(MyRes.ValidationStrings), ErrorMessageResourceName:="Required")>
        <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Name() As String

        <LocalizedDisplayName("Description", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Description() As String

        ''' <summary>
        ''' The "ARType" template renders Type instead of a plain text box.
        ''' </summary>
        <UIHint("ARType")>
        <LocalizedDisplayName("Type", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Type() As String

        ''' <summary>
        ''' All seven access-level Bytes share the "ARAccess" template, so a change to that template
        ''' affects every one of them.
        ''' </summary>
        <UIHint("ARAccess")>
        <LocalizedDisplayName("Details", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Details() As Byte

        <UIHint("ARAccess")>
        <LocalizedDisplayName("Settings", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Settings() As Byte

        <UIHint("ARAccess")>
        <LocalizedDisplayName("Applications", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Applications() As Byte

        <UIHint("ARAccess")>
        <LocalizedDisplayName("Packages", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Packages() As Byte

        <UIHint("ARAccess")>
        <LocalizedDisplayName("Administrators", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Administrators() As Byte

        <UIHint("ARAccess")>
        <LocalizedDisplayName("Gateways", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Gateways() As Byte

        <UIHint("ARAccess")>
        <LocalizedDisplayName("Roles", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Roles() As Byte

        <LocalizedDisplayName("Default", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property [Default]() As Boolean

        ''' <summary>
        ''' GroupID is the only scaffolded group field; it has no localized label and is rendered by
        ''' the "ARGroup" template.
        ''' </summary>
        <UIHint("ARGroup")>
        Public Property GroupID() As Int32

        ''' <summary>
        ''' GroupName and GroupDescription are not scaffolded and serve only as read-only context
        ''' alongside GroupID.
        ''' </summary>
        <LocalizedDisplayName("Group", NameResourceType:=GetType(MyRes.MDTResources))>
        <ScaffoldColumn(False)>
        Public Property GroupName() As String

        <LocalizedDisplayName("Description", NameResourceType:=GetType(MyRes.MDTResources))>
        <ScaffoldColumn(False)>
        Public Property GroupDescription() As String

#End Region


    End Class
End Namespace
