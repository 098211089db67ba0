' View models for role administration: RoleDetailsModel holds one role row for table display, and
' RoleEditModel holds a current role, its replacement name and a list of choices.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web
Imports SelraVik.MDT.Web.MyRes
Imports System.Web.Mvc

Namespace Areas.Admin

    ''' <summary>
    ''' RoleID is nullable and not scaffolded, so generated views render only Name and Type through
    ''' the TableString template.
    ''' </summary>
    Public Class RoleDetailsModel
        ''' <summary>
        ''' ID
        ''' </summary>
        <ScaffoldColumn(False)>
        <UIHint("TableString")>
        Public Property RoleID As Nullable(Of Integer)

        ''' <summary>
        ''' Name property
        ''' </summary>
        <UIHint("TableString")>
        Public Property Name As String

        ''' <summary>
        ''' Type property
        ''' </summary>
        <UIHint("TableString")>
        Public Property Type As String
    End Class

    ''' <summary>
    ''' NewRole alone is required for validation, and Roles is left out of scaffolded views.
    ''' </summary>
    Public Class RoleEditModel

        ''' <summary>
        ''' Role property
        ''' </summary>
        <LocalizedDisplayNameAttribute("OldRole", NameResourceType:=GetType(MDTResources))>
        Public Property Role As String

        ''' <summary>
        ''' NewRole property
        ''' </summary>
        <Required>
        <LocalizedDisplayNameAttribute("NewRole", NameResourceType:=GetType(MDTResources))>
        Public Property NewRole As String

        ''' <summary>
        ''' Roles property
        ''' </summary>
        <ScaffoldColumn(False)>
        Public Property Roles As SelectList

    End Class

End Namespace
