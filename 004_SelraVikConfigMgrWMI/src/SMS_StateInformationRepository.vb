' Binds the shared base repository to SMS_StateInformation, so all of its behaviour comes from
' that base.
Imports NLog
Imports System.Management
Imports SelraVik.WMI

Public Class SMS_StateInformationRepository
    Inherits SMS_BaseRepository(Of SMS_StateInformation)

    ''' <summary>
    ''' Only hands the connection manager to the base, without setting any search properties.
    ''' </summary>
    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
    End Sub

End Class
