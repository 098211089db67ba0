' Exposes SMS_SCI_SysResUse through the shared base repository, adding no members of its own.
Imports SelraVik.WMI

Public Class SMS_SCI_SysResUseRepository
    Inherits SMS_BaseRepository(Of SMS_SCI_SysResUse)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
    End Sub


End Class
