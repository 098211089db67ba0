' Describes one row of a category list with its ID, name and description, each rendered through
' the TableString template.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class CategoryListModel

#Region "Properties"
        ''' <summary>
        ''' ID uses TableString like the other fields, but HiddenInput and ScaffoldColumn(False)
        ''' keep it out of scaffolded columns while it stays on the model.
        ''' </summary>
        <HiddenInput()>
        <ScaffoldColumn(False)>
        <UIHint("TableString")>
        <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property ID() As Int32

        <UIHint("TableString")>
        <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Name() As String

        <UIHint("TableString")>
        <LocalizedDisplayName("Description", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Description() As String
#End Region

    End Class
End Namespace
