''' <summary>
''' Exposes SMS_Program through the shared base repository, adding no members of its own.
''' </summary>
Public Class SMS_ProgramRepository
    Inherits SMS_BaseRepository(Of SMS_Program)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)

        _SearchProperties = "".Split(",")
    End Sub

End Class
