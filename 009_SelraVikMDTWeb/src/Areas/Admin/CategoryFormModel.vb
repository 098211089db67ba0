' Bundles a Category with a SettingFormModel so one view can work with both.
Imports SelraVik.MDT.Model

Namespace Areas.Admin
    Public Class CategoryFormModel

#Region "Properties"
        Public Property Category() As Category

        Public Property NewSetting() As SettingFormModel
#End Region
    End Class
End Namespace
