' Carries a change to one application value: the current entry under the OldApplication label and
' its required replacement.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class ApplicationEditModel

#Region "Properties"

        ''' <summary>
        ''' Unlike NewApplication, this value is not Required and may post back empty.
        ''' </summary>
        <LocalizedDisplayName("OldApplication", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property Application() As String
        <LocalizedDisplayName("NewApplication", NameResourceType:=GetType(MyRes.MDTResources))>
        <Required()>
        Public Property NewApplication() As String

#End Region

    End Class
End Namespace
