' Holds an element's name and type as plain strings, both shown through the TableString template
' without localized labels.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class ElementDetailsModel

#Region "Properties"

        <UIHint("TableString")>
        Public Property Name() As String

        <UIHint("TableString")>
        Public Property Type() As String

#End Region

    End Class
End Namespace
