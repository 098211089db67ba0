' Describes one row of a list of lists: an ID, a name, a description and a Multiple flag, each
' rendered through the TableString template.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class ListListModel
#Region "Properties"

        <HiddenInput()>
        <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
        <UIHint("TableString")>
        <ScaffoldColumn(False)>
        Public Property ID() As Int32

        <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
        <UIHint("TableString")>
        Public Property Name() As String

        <LocalizedDisplayName("Description", NameResourceType:=GetType(MyRes.MDTResources))>
        <UIHint("TableString")>
        Public Property Description() As String

        ''' <summary>
        ''' Multiple is a Boolean yet still uses the TableString template, so it is shown in the
        ''' same cell style as the text fields rather than through a checkbox template.
        ''' </summary>
        <UIHint("TableString")>
        <LocalizedDisplayName("Multiple", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Multiple() As Boolean

#End Region
    End Class
End Namespace
