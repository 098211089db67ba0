' Describes a state-migration association between a source and a restore client, keyed by both
' resource IDs. It records each side's name, MAC addresses, and last logon user and domain. It
' also holds the migration type, the store path and the store's creation, release and deletion
' dates.
#Region "Imports"

Imports SelraVik.WMI
Imports System.ComponentModel.DataAnnotations

#End Region

Public Class SMS_StateMigration
    Inherits SMS_BaseClass

    ''' <summary>
    ''' SIDEBYSIDE is 0 and INPLACE is 1.
    ''' </summary>
    Public Enum enuMigrationType
        SIDEBYSIDE
        INPLACE
    End Enum

    Public Property MigrationID As String
    Public Property MigrationType As enuMigrationType
    <Key> Public Property RestoreClientResourceID As Int32
    Public Property RestoreLastLogonUserDomain As String
    Public Property RestoreLastLogonUserName As String
    Public Property RestoreMACAddresses As String
    Public Property RestoreName As String
    <Key> Public Property SourceClientResourceID As Int32
    Public Property SourceLastLogonUserDomain As String
    Public Property SourceLastLogonUserName As String
    Public Property SourceMACAddresses As String
    Public Property SourceName As String
    ''' <summary>
    ''' The three store dates hold DateTime.MinValue while unset.
    ''' </summary>
    Public Property StoreCreationDate As DateTime
    Public Property StoreDeletionDate As DateTime
    Public Property StorePath As String
    Public Property StoreReleaseDate As DateTime
    ''' <summary>
    ''' Marked Lazy and filled with SMS_StateMigrationUserNames entries.
    ''' </summary>
    <Lazy> Public Property UserNames As SMS_StateMigrationUserNames()

End Class
