''' <summary>
''' Binds the base repository to SMS_MachineSettings without setting any search properties.
''' </summary>
Public Class SMS_MachineSettingsRepository
    Inherits SMS_BaseRepository(Of SMS_MachineSettings)

    Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
    End Sub

End Class
