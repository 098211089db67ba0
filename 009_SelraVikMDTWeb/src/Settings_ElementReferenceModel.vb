' View model pairing an identity, given by type, type name, ID and name, with one element's type,
' value and sequence, all rendered through the TableString template. It is declared outside the
' Admin area namespace.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web
Imports SelraVik.MDT.Web.MyRes

''' <summary>
''' IdentityType and IdentityTypeName share the Type resource key, so both columns get the same
''' label, while the three Element properties have no display attribute and fall back to their
''' property names.
''' </summary>
Public Class Settings_ElementReferenceModel


    ''' <summary>
    ''' IdentityType
    ''' </summary>
    <UIHint("TableString")>
    <LocalizedDisplayNameAttribute("Type", NameResourceType:=GetType(MDTResources))>
    Public Property IdentityType As String

    ''' <summary>
    ''' IdentityTypeName
    ''' </summary>
    <UIHint("TableString")>
    <LocalizedDisplayNameAttribute("Type", NameResourceType:=GetType(MDTResources))>
    Public Property IdentityTypeName As String

    ''' <summary>
    ''' IdentityID
    ''' </summary>
    <LocalizedDisplayNameAttribute("ID", NameResourceType:=GetType(MDTResources))>
    <UIHint("TableString")>
    Public Property IdentityID As Integer

    ''' <summary>
    ''' IdentityName
    ''' </summary>
    <UIHint("TableString")>
    <LocalizedDisplayNameAttribute("Name", NameResourceType:=GetType(MDTResources))>
    Public Property IdentityName As String

    ''' <summary>
    ''' ElementType
    ''' </summary>
    <UIHint("TableString")>
    Public Property ElementType As String

    ''' <summary>
    ''' ElementValue
    ''' </summary>
    <UIHint("TableString")>
    Public Property ElementValue As String

    ''' <summary>
    ''' ElementSequence
    ''' </summary>
    <UIHint("TableString")>
    Public Property ElementSequence As Integer

End Class
