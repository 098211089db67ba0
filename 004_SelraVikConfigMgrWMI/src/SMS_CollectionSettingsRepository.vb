''' <summary>
''' Binds the base repository to SMS_CollectionSettings, with CollectionID as its sole search
''' property.
''' </summary>
Public Class SMS_CollectionSettingsRepository
    Inherits SMS_BaseRepository(Of SMS_CollectionSettings)

    Sub New(connectionManager As ConnectionManager)
        MyBase.New(connectionManager)
        _SearchProperties = "CollectionID".Split(","c)
    End Sub

End Class
