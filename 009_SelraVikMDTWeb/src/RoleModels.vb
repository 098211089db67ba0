' Defines view models for the roles attached to an identity. Each role entry implements
' ISettings_Element with the fixed ElementType "Settings_Role". The list model exposes its entries
' through ISettings_ElementList, has add, modify and delete flags, and carries a SelectList of
' roles to choose from. The form pairs the old role with a required new one.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.MDT.Model
Imports System.Web.Mvc
Imports SelraVik.Web


''' <summary>
''' A role in an identity's list of roles, incl. its sequence.
''' </summary>
Public Class Settings_RoleModel
    Implements ISettings_Element

    Public Property ID As Integer Implements ISettings_Element.ID
    Public Property Sequence As Integer Implements ISettings_Element.Sequence
    Public Property [Type] As String Implements ISettings_Element.Type
    Public Property Value As String

    Public ReadOnly Property ElementType As String Implements ISettings_Element.ElementType
        Get
            Return "Settings_Role"
        End Get
    End Property
End Class

Public Class Settings_RoleListModel
    Implements ISettings_ElementList

    Public Property IdentityType As String
    Public Property IdentityID As Integer

    Public Property Modify As Boolean
    Public Property Delete As Boolean
    Public Property Add As Boolean

    Public Property ElementType As String

    ''' <summary>
    ''' Typed as the interface, not as Settings_RoleModel, so it can also hold other
    ''' ISettings_Element implementations.
    ''' </summary>
    Public Property Elements As IEnumerable(Of ISettings_Element) Implements ISettings_ElementList.Elements

    ''' <summary>
    ''' A SelectList of the available roles, which a view can render as a drop-down list.
    ''' </summary>
    Public Property AvailableRoles As SelectList

End Class

Public Class Settings_RoleFormModel

    Public Property ID As Integer
    Public Property Sequence As Integer
    Public Property Type As String


    <LocalizedDisplayName("OldRole", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property OldRole As String

    ''' <summary>
    ''' Required makes validation fail when no new role is posted.
    ''' </summary>
    <LocalizedDisplayName("NewRole", NameResourceType:=GetType(MyRes.MDTResources))>
    <Required()>
    Public Property Role As String

    Public Property AvailableRoles As SelectList
End Class
