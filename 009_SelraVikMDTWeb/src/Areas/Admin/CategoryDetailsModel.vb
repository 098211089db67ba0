' Holds one category's ID, name and description for its details view, with the ID kept out of
' scaffolded output.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class CategoryDetailsModel

#Region "Properties"
        <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
        <ScaffoldColumn(False)>
        <HiddenInput()>
        Public Property ID() As Int32

        ''' <summary>
        ''' Name has no Required attribute here, so an empty name passes model validation.
        ''' </summary>
        <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Name() As String

        <LocalizedDisplayName("Description", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Description() As String

#End Region
    End Class
End Namespace
