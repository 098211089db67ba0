Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web

''' <summary>
''' Model class for an Administrator incl. a sequence.
''' </summary>
''' <remarks></remarks>
Public Class Settings_AdministratorModel
    Implements ISettings_Element

    Public Property ID As Integer Implements ISettings_Element.ID
    Public Property Sequence As Integer Implements ISettings_Element.Sequence
    ''' <summary>
    ''' Brackets are needed because Type is a reserved word in Visual Basic.
    ''' </summary>
    Public Property [Type] As String Implements ISettings_Element.Type
    Public Property Value As String

    ''' <summary>
    ''' Fixed tag, the same for every instance; renaming the class does not change it.
    ''' </summary>
    Public ReadOnly Property ElementType As String Implements ISettings_Element.ElementType
        Get
            Return "Settings_Administrator"
        End Get
    End Property
End Class

''' <summary>
''' Model class for an Administrator web form.
''' </summary>
''' <remarks></remarks>
Public Class Settings_AdministratorFormModel
    Public Property ID As Integer
    Public Property Sequence As Integer
    Public Property [Type] As String

    ''' <summary>
    ''' Not required, so it may be left empty while Administrator must be filled.
    ''' </summary>
    <LocalizedDisplayName("OldAdministrator", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property OldAdministrator As String

    ''' <summary>
    ''' The Required check applies only to the new value; an empty entry fails validation on post.
    ''' </summary>
    <Required()>
    <LocalizedDisplayName("NewAdministrator", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property Administrator As String
End Class


''' <summary>
''' Model class to be used by the view to display all administrators.
''' </summary>
''' <remarks></remarks>
Public Class Settings_AdministratorListModel
    Public Property IdentityType As String
    Public Property IdentityID As Integer
    Public Property AccessLevelSet As AccessLevelSet
    Public Property Administrators As List(Of Settings_AdministratorModel)
End Class
