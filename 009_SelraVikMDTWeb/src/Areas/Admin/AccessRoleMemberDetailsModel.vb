Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

Namespace Areas.Admin
    ''' <summary>
    ''' Links one user to one access role. Only AccessRoleName is validated; the user fields accept
    ''' empty input.
    ''' </summary>
    Public Class AccessRoleMemberDetailsModel

#Region "Properties"

        ''' <summary>
        ''' Carries one role membership for admin views, pairing the role's ID, name and description
        ''' with a user's ID, login name and personal names, and requiring only the role name when
        ''' posted input is validated.
        ''' </summary>
        <ScaffoldColumn(False)>
        <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
        <HiddenInput()>
        Public Property ID() As Int32

        Public Property Type() As String

        ''' <summary>
        ''' Hidden from scaffolded views and, unlike ID, not marked HiddenInput, so a scaffolded
        ''' form does not emit it.
        ''' </summary>
        <ScaffoldColumn(False)>
        Public Property AccessRoleID() As Int32

        ''' <summary>
        ''' An empty, missing or whitespace-only value fails validation, with the message looked up
        ''' under the Required key of ValidationStrings.
        ''' </summary>
        <Required(ErrorMessageResourceType:=GetType(MyRes.ValidationStrings), ErrorMessageResourceName:="Required")>
        <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property AccessRoleName() As String

        Public Property AccessRoleDescription() As String

        Public Property Instance() As Int32

        Public Property UserID() As Int32

        Public Property UserName() As String

        Public Property Lastname() As String

        Public Property Firstname() As String

#End Region


    End Class
End Namespace
