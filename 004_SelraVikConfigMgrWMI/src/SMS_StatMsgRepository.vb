' Binds the shared base repository to SMS_StatMsg and adds no members of its own.
Imports NLog
Imports System.Management
Imports SelraVik.WMI

Public Class SMS_StatMsgRepository
    Inherits SMS_BaseRepository(Of SMS_StatMsg)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
    End Sub

End Class
