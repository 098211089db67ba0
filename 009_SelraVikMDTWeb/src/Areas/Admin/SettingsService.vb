Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web.Utilities

Namespace Areas.Admin
    Public Class SettingsService

        Private _SettingsRepository As Model.Settings_Repository

        Public Sub New()

            Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(ConnectionStringType.EFConnection)

            Dim context As New Model.MDTEntities(ConnectionString)
            _SettingsRepository = New Model.Settings_Repository(context)

        End Sub

        Public Sub New(SettingsRepository As Model.Settings_Repository)
            _SettingsRepository = SettingsRepository
        End Sub

        Public Function CreateCustomSetting(SettingName As String) As String
            If Not String.IsNullOrEmpty(SettingName) Then
                ' Spaces become underscores before creation, e.g. "Default Gateway" becomes
                ' "Default_Gateway". That adjusted name is returned only when Create reports True;
                ' empty input or a failed create gives Nothing.
                SettingName = SettingName.Replace(" ", "_")
                If _SettingsRepository.Create(SettingName) Then
                    Return SettingName
                End If
            End If
            Return Nothing
        End Function

    End Class
End Namespace
