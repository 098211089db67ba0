' Extends Settings_Category with the lists and setting names a form needs.
Imports SelraVik.MDT.Model

Namespace Areas.Admin
    Public Class SettingFormModel
        Inherits Settings_Category

        Public Property Lists As List(Of List)

        Public Property Settings As List(Of String)

    End Class
End Namespace
