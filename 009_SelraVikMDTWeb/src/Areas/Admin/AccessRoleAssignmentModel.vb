' Carries one access role assignment with the role's name, type and per-area levels, plus the
' group, user and instance it applies to, for display and editing. The ID fields are kept out of
' scaffolded output, while the name fields carry the labels users see.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class AccessRoleAssignmentModel

#Region "Properties"

        ''' <summary>
        ''' HiddenInput together with ScaffoldColumn(False) keeps the key with the model but leaves
        ''' it out of scaffolded display and editor output.
        ''' </summary>
        <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
        <HiddenInput()>
        <ScaffoldColumn(False)>
        Public Property ID() As Int32

        <ScaffoldColumn(False)>
        Public Property AccessRoleID() As Int32

        ''' <summary>
        ''' Name is the only required field here, and its error text comes from the
        ''' ValidationStrings resource under the key "Required".
        ''' </summary>
        <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
        <Required(ErrorMessageResourceType:=GetType(MyRes.ValidationStrings), ErrorMessageResourceName:="Required")>
        Public Property Name() As String

        <LocalizedDisplayName("Description", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Description() As String

        <LocalizedDisplayName("Type", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Type() As String

        ''' <summary>
        ''' This and the next six areas are held as a Byte rather than a Boolean, so each can carry
        ''' any value from 0 to 255.
        ''' </summary>
        <LocalizedDisplayName("Details", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Details() As Byte

        <LocalizedDisplayName("Settings", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Settings() As Byte

        <LocalizedDisplayName("Applications", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Applications() As Byte

        <LocalizedDisplayName("Packages", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Packages() As Byte

        <LocalizedDisplayName("Administrators", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Administrators() As Byte

        <LocalizedDisplayName("Gateways", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Gateways() As Byte

        <LocalizedDisplayName("Roles", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Roles() As Byte
        ''' <summary>
        ''' Brackets are needed because Default is a Visual Basic keyword.
        ''' </summary>
        <LocalizedDisplayName("Default", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property [Default]() As Boolean

        <ScaffoldColumn(False)>
        Public Property GroupID() As Int32

        <LocalizedDisplayName("Group", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property GroupName() As String

        ''' <summary>
        ''' Reuses the "Description" resource key, so its label matches the role's own Description
        ''' label.
        ''' </summary>
        <LocalizedDisplayName("Description", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property GroupDescription() As String


        ''' <summary>
        ''' UserID and InstanceID are hidden from scaffolding, like GroupID; only the matching names
        ''' are shown.
        ''' </summary>
        <ScaffoldColumn(False)>
        Public Property UserID() As Int32

        <LocalizedDisplayName("Username", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Username() As String

        <ScaffoldColumn(False)>
        Public Property InstanceID() As Int32

        ''' <summary>
        ''' With no display attribute, any scaffolded label falls back to the property name.
        ''' </summary>
        Public Property InstanceName() As String

#End Region

    End Class
End Namespace
