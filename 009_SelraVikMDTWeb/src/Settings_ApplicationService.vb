' Manages the ordered applications attached to an identity, maps them to view models, and searches
' the application catalogue. Two repositories share the MDT connection. The settings repository
' holds the per-identity rows, and the application repository turns an application ID into its
' name for Get. Rows store only the first letter of the identity type, and the models from
' GetList, Add and Edit echo the caller's full type. EditSequence rebuilds the whole list to set a
' new order.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web

Imports SelraVik.MDT.Model

Public Class Settings_ApplicationService

    Private _Settings_ApplicationRepository As Settings_ApplicationRepository
    Private _ApplicationRepository As SelraVik.MDT.Model.ApplicationRepository

    Public Sub New()
        Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _Settings_ApplicationRepository = New Settings_ApplicationRepository(ConnectionString)
        _ApplicationRepository = New SelraVik.MDT.Model.ApplicationRepository(ConnectionString)
    End Sub

    ''' <summary>
    ''' Only the settings repository is passed in. _ApplicationRepository is built from the MDT
    ''' connection string, as Get calls it.
    ''' </summary>
    Public Sub New(ByVal Settings_ApplicationRepository As Settings_ApplicationRepository)
        _Settings_ApplicationRepository = Settings_ApplicationRepository
        _ApplicationRepository = New SelraVik.MDT.Model.ApplicationRepository(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))
    End Sub

    ''' <summary>
    ''' Expects a matching entry. With none, Settings_Application is Nothing and the lookup below
    ''' throws.
    ''' </summary>
    ''' <summary>
    ''' The identity's applications in sequence order.
    ''' </summary>
    Public Function GetList(ByVal IdentityType As String, ByVal IdentityID As Integer) As IQueryable(Of Settings_ApplicationModel)
        ' Left keeps only the first character, so "Location" is queried as "L". Ordering by
        ' Sequence returns the applications in stored order.
        Return From a In _Settings_ApplicationRepository.Get(Left(IdentityType, 1), IdentityID)
               Order By a.Sequence
               Select New Settings_ApplicationModel With {.ID = a.ID, .Sequence = a.Sequence, .Type = IdentityType, .Value = a.Applications}
    End Function

    Public Function [Get](ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Settings_ApplicationFormModel
        Dim Settings_Application As Settings_Application = _Settings_ApplicationRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)
        Dim Application As SelraVik.MDT.Model.Application
        Dim ApplicationView As New Settings_ApplicationFormModel

        ' The Applications column holds the application's ID, which is used as the key into the
        ' application repository.
        Application = _ApplicationRepository.Get(Settings_Application.Applications)

        ApplicationView.ID = Settings_Application.ID
        ' Type here is the stored one-letter value, unlike Add and Edit, which return the caller's
        ' full string.
        ApplicationView.Type = Settings_Application.Type
        ApplicationView.Sequence = Settings_Application.Sequence
        ApplicationView.ApplicationID = Settings_Application.Applications

        ' A found application with a name shows that name. An unknown or unnamed application is
        ' shown by its ID instead.
        If Not IsNothing(Application) AndAlso Not String.IsNullOrEmpty(Application.Name) Then
            ApplicationView.Application = Application.Name
        Else
            ApplicationView.Application = Settings_Application.Applications
        End If

        Return ApplicationView
    End Function

    Public Function Add(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Application As String) As Settings_ApplicationModel
        Dim Settings_ApplicationEntry As New Settings_Application
        Settings_ApplicationEntry.Type = Left(IdentityType, 1)
        Settings_ApplicationEntry.ID = IdentityID
        Settings_ApplicationEntry.Applications = Application

        ' The entry the repository returns is the one that gets mapped, so values it assigns, such
        ' as Sequence, reach the model.
        Settings_ApplicationEntry = _Settings_ApplicationRepository.Add(Settings_ApplicationEntry)

        Dim Settings_ApplicationView As New Settings_ApplicationModel

        ' InjectFrom copies the properties with matching names. Type and Value are then set by
        ' hand, because the stored type is one letter and the ID sits in Applications.
        Omu.ValueInjecter.StaticValueInjecter.InjectFrom(Settings_ApplicationView, Settings_ApplicationEntry)
        Settings_ApplicationView.Type = IdentityType
        Settings_ApplicationView.Value = Settings_ApplicationEntry.Applications
        Return Settings_ApplicationView

    End Function


    Public Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Application As String) As Settings_ApplicationModel
        Dim Settings_ApplicationEntry As Settings_Application
        Dim Settings_ApplicationView As New Settings_ApplicationModel

        Settings_ApplicationEntry = _Settings_ApplicationRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)
        ' With no row at that sequence, nothing is written and an empty model is returned.
        If Not Settings_ApplicationEntry Is Nothing Then
            Settings_ApplicationEntry.Applications = Application
            Settings_ApplicationEntry = _Settings_ApplicationRepository.Edit(Settings_ApplicationEntry)
            Omu.ValueInjecter.StaticValueInjecter.InjectFrom(Settings_ApplicationView, Settings_ApplicationEntry)
            Settings_ApplicationView.Type = IdentityType
            Settings_ApplicationView.Value = Settings_ApplicationEntry.Applications
        End If

        Return Settings_ApplicationView
    End Function


    Public Function EditSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As List(Of Settings_ApplicationModel)) As List(Of Settings_ApplicationModel)
        ' An empty list changes nothing and is returned as given.
        If Sequence.Count > 0 Then
            Dim Settings_Application As List(Of Settings_Application) = _Settings_ApplicationRepository.Get(IdentityType, IdentityID).ToList
            ' All current rows are removed before any are added again. The repository therefore
            ' numbers the new rows in list order, with the first item added first.
            For Each Item As Settings_Application In Settings_Application
                _Settings_ApplicationRepository.Delete(Item)
            Next
            For Each Item As Settings_ApplicationModel In Sequence
                Dim NewSettings_Application As Settings_Application = _Settings_ApplicationRepository.Add(IdentityType, IdentityID, Item.Value)
                ' The assigned sequence is copied back into the caller's item, so the returned
                ' list reflects the stored order.
                Item.Sequence = NewSettings_Application.Sequence
            Next
        End If
        Return Sequence
    End Function


    Public Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Boolean
        Dim Deleted As Boolean = False

        ' The type is cut to its first letter, matching how Add stores it.
        Deleted = _Settings_ApplicationRepository.Delete(Left(IdentityType, 1), IdentityID, Sequence)

        Return Deleted
    End Function

    Public Function Search(Optional ByVal SearchString As String = "") As IQueryable(Of ApplicationListModel)
        ' The search runs through the settings repository but yields catalogue applications rather
        ' than the identity's rows. Each result becomes a name and ID pair.
        Dim applications As IQueryable(Of [SelraVik].[MDT].Model.Application) = _Settings_ApplicationRepository.Search(SearchString)

        Return applications.Select(Function(a) New ApplicationListModel With {.ApplicationName = a.Name, .ApplicationID = a.ApplicationID})


    End Function

End Class
