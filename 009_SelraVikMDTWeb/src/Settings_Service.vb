Imports System.Collections.Generic
Imports System.Linq
Imports SelraVik.MDT.Model

''' <summary>
''' The settings of one identity (its row of the Settings table), and the groups whose categories
''' decide which of them a page shows. Only the first character of IdentityType is used as the key,
''' so "Computer" is looked up and stored as "C".
''' </summary>
Public Class Settings_Service

    Private _Settings_Repository As Settings_Repository
    Private _GroupRepository As GroupRepository

    Public Sub New()
        Dim context As New MDTEntities(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))
        _Settings_Repository = New Settings_Repository(context)
        _GroupRepository = New GroupRepository(context)
    End Sub

    ''' <summary>
    ''' The identity's settings by column name (any case). The identity gets its row of the Settings
    ''' table here if it has none yet.
    ''' </summary>
    Public Function GetSettings(ByVal IdentityType As String, ByVal IdentityID As Integer) As Hashtable
        Dim Settings As New Hashtable(StringComparer.OrdinalIgnoreCase)
        For Each Setting As SimpleSetting In If(_Settings_Repository.Get(Left(IdentityType, 1), IdentityID), New SimpleSetting() {})
            Settings(Setting.Name) = Setting.Value
        Next
        Return Settings
    End Function

    Public Function GetGroups() As List(Of Group)
        Return _GroupRepository.Get.OrderBy(Function(g) g.ID).ToList
    End Function

    ''' <summary>
    ''' The group with its categories, their settings and the lists' entries; Nothing for an unknown
    ''' ID.
    ''' </summary>
    Public Function GetGroup(ByVal GroupID As Integer) As Group
        Return _GroupRepository.Get(GroupID)
    End Function

    Public Sub Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Settings As List(Of SimpleSetting))
        _Settings_Repository.Edit(Left(IdentityType, 1), IdentityID, Settings)
    End Sub

End Class
