' Carries a change to one administrator value: the current entry under the OldAdministrator label
' and its required replacement.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web

Namespace Areas.Admin

    Public Class AdministratorEditModel

#Region "Properties"

        <LocalizedDisplayName("OldAdministrator", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Administrator() As String


        ''' <summary>
        ''' Required has no resource type here, so the framework's default error message applies.
        ''' </summary>
        <LocalizedDisplayName("NewAdministrator", NameResourceType:=GetType(MyRes.MDTResources))>
        <Required()>
        Public Property NewAdministrator() As String

#End Region

    End Class

End Namespace
