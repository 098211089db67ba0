' Manages an ordered list of administrator entries held for an identity, which is named by a type
' string and an ID. Stored Settings_Administrator rows become Settings_AdministratorModel objects.
' A row stores only the first character of the type, while the models hand the caller's full type
' string back. Each row is found by type letter, identity ID and sequence number. EditSequence
' rebuilds the whole list so that the stored order follows the list it receives.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports SelraVik.MDT.Model

Public Class Settings_AdministratorService

    Private _Settings_AdministratorRepository As Settings_AdministratorRepository

    Public Sub New()
        Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _Settings_AdministratorRepository = New Settings_AdministratorRepository(ConnectionString)
    End Sub

    Public Sub New(ByVal Settings_AdministratorRepository As Settings_AdministratorRepository)
        _Settings_AdministratorRepository = Settings_AdministratorRepository
    End Sub

    ''' <summary>
    ''' The identity's administrators in sequence order.
    ''' </summary>
    Public Function GetList(ByVal IdentityType As String, ByVal IdentityID As Integer) As IQueryable(Of Settings_AdministratorModel)
        ' Left keeps only the first character, so a type of "Location" is looked up as "L" and a
        ' one-letter type passes unchanged. Rows are ordered by Sequence so the list shows in
        ' stored order.
        Return From a In _Settings_AdministratorRepository.Get(Left(IdentityType, 1), IdentityID)
               Order By a.Sequence
               Select New Settings_AdministratorModel With {.ID = a.ID, .Sequence = a.Sequence, .Type = IdentityType, .Value = a.Administrators}
    End Function

    Public Function [Get](ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Settings_AdministratorModel
        Dim Settings_Administrator As Settings_Administrator = _Settings_AdministratorRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)
        Dim Settings_AdministratorView As New Settings_AdministratorModel

        ' InjectFrom fills the properties with matching names. Value is set by hand because its
        ' source column is named Administrators.
        Omu.ValueInjecter.StaticValueInjecter.InjectFrom(Settings_AdministratorView, Settings_Administrator)
        Settings_AdministratorView.Value = Settings_Administrator.Administrators
        Return Settings_AdministratorView
    End Function


    Public Function Add(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Administrator As String) As Settings_AdministratorModel
        Dim Settings_AdministratorEntry As New Settings_Administrator
        Settings_AdministratorEntry.Type = Left(IdentityType, 1)
        Settings_AdministratorEntry.ID = IdentityID
        Settings_AdministratorEntry.Administrators = Administrator

        ' The entry the repository returns is the one that gets mapped, so any fields it assigns,
        ' such as Sequence, reach the model.
        Settings_AdministratorEntry = _Settings_AdministratorRepository.Add(Settings_AdministratorEntry)

        Dim Settings_AdministratorView As New Settings_AdministratorModel

        Omu.ValueInjecter.StaticValueInjecter.InjectFrom(Settings_AdministratorView, Settings_AdministratorEntry)
        Settings_AdministratorView.Type = IdentityType
        Settings_AdministratorView.Value = Settings_AdministratorEntry.Administrators
        Return Settings_AdministratorView
    End Function

    Public Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Administrator As String) As Settings_AdministratorModel
        Dim Settings_AdministratorEntry As Settings_Administrator
        Dim Settings_AdministratorView As New Settings_AdministratorModel

        Settings_AdministratorEntry = _Settings_AdministratorRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)
        ' If no row has this sequence, nothing is written and the new, empty model is returned.
        If Not Settings_AdministratorEntry Is Nothing Then
            Settings_AdministratorEntry.Administrators = Administrator
            Settings_AdministratorEntry = _Settings_AdministratorRepository.Edit(Settings_AdministratorEntry)
            Omu.ValueInjecter.StaticValueInjecter.InjectFrom(Settings_AdministratorView, Settings_AdministratorEntry)
            Settings_AdministratorView.Type = IdentityType
            Settings_AdministratorView.Value = Settings_AdministratorEntry.Administrators
        End If

        Return Settings_AdministratorView
    End Function

    Public Function EditSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As List(Of Settings_AdministratorModel)) As List(Of Settings_AdministratorModel)
        ' An empty list leaves the stored rows untouched and is returned as given.
        If Sequence.Count > 0 Then
            Dim Settings_Administrator As List(Of Settings_Administrator) = _Settings_AdministratorRepository.Get(IdentityType, IdentityID).ToList
            ' Every current row is removed before any new one is added. The new rows then take
            ' their sequence numbers in list order, so for a list of three the first item is added
            ' first.
            For Each Item As Settings_Administrator In Settings_Administrator
                _Settings_AdministratorRepository.Delete(Item)
            Next
            For Each Item As Settings_AdministratorModel In Sequence
                Dim NewSettings_Administrator As Settings_Administrator = _Settings_AdministratorRepository.Add(IdentityType, IdentityID, Item.Value)
                ' The sequence assigned by the repository is written back into the caller's item,
                ' which is why the same list is returned.
                Item.Sequence = NewSettings_Administrator.Sequence
            Next
        End If
        Return Sequence
    End Function


    Public Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Boolean
        Dim Deleted As Boolean = False

        ' The type is cut to one letter here too, matching how Add stores it.
        Deleted = _Settings_AdministratorRepository.Delete(Left(IdentityType, 1), IdentityID, Sequence)

        Return Deleted
    End Function

End Class
