' Describes one row of a group list with its ID, name and description, each rendered through the
' TableString template.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class GroupListModel

#Region "Properties"
        ''' <summary>
        ''' ID carries HiddenInput and ScaffoldColumn(False), so it is left out of the scaffolded
        ''' columns but is still available to the view.
        ''' </summary>
        <UIHint("TableString")>
        <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
        <HiddenInput()>
        <ScaffoldColumn(False)>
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
