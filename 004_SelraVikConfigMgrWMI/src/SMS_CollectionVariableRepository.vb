''' <summary>
''' Binds the base repository to SMS_CollectionVariable, with Name as its sole search property.
''' </summary>
Public Class SMS_CollectionVariableRepository
    Inherits SMS_BaseRepository(Of SMS_CollectionVariable)

    Sub New(connectionManager As ConnectionManager)
        MyBase.New(connectionManager)
        _SearchProperties = "Name".Split(","c)
    End Sub

End Class
