' Models for listing and editing make and model records, exposed through IIdentity with a resource
' type label and a display name built from both fields. The model name is stored in Model and
' mirrored by MModel. Model is hidden from scaffolding, so generated forms show and bind MModel,
' and every read or write goes through to Model. Both carry the same caption and Required rule.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

''' <summary>
''' Model class to display/edit Database MakeModel details.
''' </summary>
''' <remarks></remarks>
Public Class MakeModelDetailsListModel
    Public Property AccessLevelSet As AccessLevelSet
    Public Property MakeModels As IList(Of MakeModelDetailsModel)
End Class

''' <summary>
''' Model class to display/edit Database MakeModel details.
''' </summary>
''' <remarks></remarks>
Public Class MakeModelDetailsModel
    Implements IIdentity

    <HiddenInput()>
    <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property ID As Integer Implements IIdentity.ID

    <LocalizedDisplayName("Type", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public ReadOnly Property Type As String Implements IIdentity.Type
        Get
            Return MyRes.MDTResources.MakeModel
        End Get
    End Property

    <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public ReadOnly Property Name As String Implements IIdentity.Name
        Get
            ' Make "A" and Model "B" give "A B". VB's & treats Nothing as empty text, so a missing
            ' Model gives "A " with a trailing space.
            Return Make & " " & Me.Model
        End Get
    End Property

    <LocalizedDisplayName("Make", NameResourceType:=GetType(MyRes.MDTResources))>
    <Required(ErrorMessageResourceName:="Required", ErrorMessageResourceType:=GetType(MyRes.ValidationStrings))>
    Public Property Make As String

    ''' <summary>
    ''' This is the stored value. ScaffoldColumn(False) keeps generated forms from rendering it
    ''' twice next to MModel.
    ''' </summary>
    <LocalizedDisplayName("ModelName", NameResourceType:=GetType(MyRes.MDTResources))>
    <Required(ErrorMessageResourceName:="Required", ErrorMessageResourceType:=GetType(MyRes.ValidationStrings))>
    <ScaffoldColumn(False)>
    Public Property Model As String


    ''' <summary>
    ''' This is an alias with no backing field of its own. A value bound here lands in Model, so the
    ''' two can never differ.
    ''' </summary>
    <LocalizedDisplayName("ModelName", NameResourceType:=GetType(MyRes.MDTResources))>
    <Required(ErrorMessageResourceName:="Required", ErrorMessageResourceType:=GetType(MyRes.ValidationStrings))>
    Public Property MModel As String
        Get
            Return Me.Model
        End Get
        Set(value As String)
            Me.Model = value
        End Set
    End Property


    Public Property AccessLevelSet As AccessLevelSet

End Class
