' Carries a change to one package value: the current entry under the OldPackage label and its
' required replacement.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web
Namespace Areas.Admin

    Public Class PackageEditModel

#Region "Properties"

        ''' <summary>
        ''' Package is not Required, so only NewPackage must be filled in for the model to validate.
        ''' </summary>
        <LocalizedDisplayName("OldPackage", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Package() As String

        <LocalizedDisplayName("NewPackage", NameResourceType:=GetType(MyRes.MDTResources))>
        <Required()>
        Public Property NewPackage() As String

#End Region

    End Class
End Namespace
