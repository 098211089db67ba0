' Bundles a Group with a list of Category objects so one view can work with both.
Imports System.Collections.Generic
Imports SelraVik.MDT.Model

Namespace Areas.Admin
    Public Class GroupFormModel

#Region "Properties"
        Public Property Group() As Group

        Public Property Categories() As List(Of Category)
#End Region
    End Class
End Namespace
