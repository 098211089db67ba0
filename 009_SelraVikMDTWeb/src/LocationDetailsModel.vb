' Models for listing and editing location records. The list model pairs the locations with the
' caller's AccessLevelSet. Each location exposes IIdentity, with a fixed resource type label and
' the Location text as its display name. Location is the only required, user-edited field.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

''' <summary>
''' Model to display/edit database location details.
''' </summary>
''' <remarks></remarks>
Public Class LocationDetailsListModel
    Public Property AccessLevelSet As AccessLevelSet
    ''' <summary>
    ''' Each entry carries its own AccessLevelSet as well as the one on the list.
    ''' </summary>
    Public Property Locations As IList(Of LocationDetailsModel)

End Class

''' <summary>
''' Model to display/edit database location details.
''' </summary>
''' <remarks></remarks>
Public Class LocationDetailsModel
    Implements IIdentity

    <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
    <HiddenInput()>
    Public Property ID As Integer Implements IIdentity.ID

    <LocalizedDisplayName("Type", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public ReadOnly Property Type As String Implements IIdentity.Type
        Get
            Return MyRes.MDTResources.Location
        End Get
    End Property

    <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public ReadOnly Property Name As String Implements IIdentity.Name
        Get
            ' The display name is the raw Location value, so it is Nothing until Location is set.
            Return Location
        End Get
    End Property

    ''' <summary>
    ''' Leaving this empty fails validation with the Required message from ValidationStrings.
    ''' </summary>
    <LocalizedDisplayName("Location", NameResourceType:=GetType(MyRes.MDTResources))>
    <Required(ErrorMessageResourceName:="Required", ErrorMessageResourceType:=GetType(MyRes.ValidationStrings))>
    Public Property Location As String

    Public Property AccessLevelSet As AccessLevelSet

End Class
