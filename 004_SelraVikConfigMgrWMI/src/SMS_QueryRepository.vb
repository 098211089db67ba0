''' <summary>
''' Exposes SMS_Query through the base repository, setting QueryID, Comments, LimitToCollectionID
''' and TargetClassName as search properties.
''' </summary>
Public Class SMS_QueryRepository
    Inherits SMS_BaseRepository(Of SMS_Query)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)

        _SearchProperties = "QueryID,Comments,LimitToCollectionID,TargetClassName".Split(",")
    End Sub

End Class
