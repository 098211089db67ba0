' Describes a collection keyed by CollectionID, holding its rules, refresh settings, change and
' refresh timestamps, and counts of variables, power configurations and service windows.
Imports System.ComponentModel.DataAnnotations

Public Class SMS_Collection
    Inherits SMS_BaseClass

    ''' <summary>
    ''' New instances get a placeholder name so the Required Name is never empty, and they start
    ''' with a manual refresh type.
    ''' </summary>
    Public Sub New()
        Name = "New Collection"
        RefreshType = enuRefreshType.MANUAL
    End Sub

    <Key>
    Public Property CollectionID As String

    <Lazy()>
    Public Property CollectionRules As List(Of String)


    Public Property CollectionVariablesCount As Integer


    Public Property Comment As String

    Public Property CurrentStatus As enuStatus
    Public Property LastChangeTime As DateTime
    Public Property LastMemberChangeTime As DateTime
    Public Property LastRefreshTime As DateTime
    Public Property MemberClassName As String

    <Required>
    Public Property Name As String

    Public Property OwnedByThisSite As Boolean

    Public Property PowerConfigsCount As Integer


    <Lazy()>
    Public Property RefreshSchedule As List(Of String)

    ''' <summary>
    ''' RefreshType is marked Lazy yet set in the constructor, so a new object holds MANUAL before
    ''' any lazy data is read.
    ''' </summary>
    <Lazy()>
    Public Property RefreshType As enuRefreshType


    Public Property ReplicateToSubSites As Boolean

    Public Property ServiceWindowsCount As Integer

End Class
