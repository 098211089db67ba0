' Reads and writes the "FrontEndSettings" key/value section of the web configuration. The
' constructor opens the configuration once and keeps both the configuration and the section.
' ApplicationSettings and WriteSetting work on that shared state, so they rely on construction
' having succeeded.
Imports System.Configuration
Imports System.Runtime.CompilerServices
Imports System.Web.Configuration
Public Class FrontEndConfiguration
    Private _config As System.Configuration.Configuration
    Private _AppSettings As AppSettingsSection


    Public Sub New()
        Try
            ' "~" opens the configuration at the application root; any exception is caught,
            ' leaving both fields Nothing.
            _config = WebConfigurationManager.OpenWebConfiguration("~")
            _AppSettings = _config.GetSection("FrontEndSettings")
        Catch ex As Exception

        End Try 
    End Sub

    Public ReadOnly Property ApplicationSettings As KeyValueConfigurationCollection
        Get
            Return _AppSettings.Settings
        End Get
    End Property

    Public Function WriteSetting(ByVal Key As String, ByVal value As String) As Boolean
        Dim Setting As KeyValueConfigurationElement
        Setting = _AppSettings.Settings(Key)


        ' A missing key is added first and then fetched again, so the assignment below works for
        ' new and existing keys alike.
        If IsNothing(Setting) Then
            _AppSettings.Settings.Add(Key, value)
            Setting = _AppSettings.Settings(Key)
        End If

        Setting.Value = value

        ' Saving writes the whole opened configuration back to disk.
        _Config.Save()
        Return True

    End Function

    Public Sub UpdateAppSettings()
        Dim val As AppSettingsSection
        ' Update the AppSettings
        Dim oConfig As System.Configuration.Configuration = WebConfigurationManager.OpenWebConfiguration("/configTarget")
        val = oConfig.GetSection("FrontEndSettings")

        ' The new key is numbered by the current count, so a section holding three settings gains
        ' key_3 with value_3.
        Dim count As Integer = val.Settings.Count
        ' add a new key
        val.Settings.Add("key_" & count.ToString(), "value_" & count.ToString())

        ' save to disk
        oConfig.Save()
    End Sub


End Class
