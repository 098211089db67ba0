' Keeps the Active Directory site names tied to a location and maps each stored row to a
' Settings_ADSiteModel. All calls share one Settings_ADSiteRepository. Rows are found by location
' ID plus site name, so Edit is a delete of the old name followed by an add of the new one.
Imports System.Linq
Imports System.Web
Imports SelraVik.MDT.Model
Imports NLog

Public Class Settings_ADSiteService

    Private _Domain As String
    Private _Username As String
    Private _Password As String
    Private _Settings_ADSiteRepository As Settings_ADSiteRepository
    Private _ADController As SelraVik.AD.Controller

    Dim logger As Logger = LogManager.GetCurrentClassLogger()

    Public Sub New()
        Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _Settings_ADSiteRepository = New Settings_ADSiteRepository(ConnectionString)

    End Sub

    Public Sub New(ByVal Settings_ADSiteRepository As Settings_ADSiteRepository)
        _Settings_ADSiteRepository = Settings_ADSiteRepository
    End Sub

    Public Function GetList(ByVal IdentityID As Integer) As IQueryable(Of Settings_ADSiteModel)

        Dim Settings_ADSites As IQueryable(Of LocationIdentity_ADSite) = _Settings_ADSiteRepository.Get(IdentityID)
        ' The projection is left as a query, so it runs when the caller enumerates the list.
        Dim Settings_ADSiteList As IQueryable(Of Settings_ADSiteModel) = Settings_ADSites.Select(Function(a) New Settings_ADSiteModel With {.ID = a.ID, _
                                          .ADSite = a.ADSite})

        Return Settings_ADSiteList
    End Function

    Public Function [Get](ByVal IdentityID As Integer, ByVal ADSite As String) As Settings_ADSiteModel
        Dim Settings_ADSite As LocationIdentity_ADSite = _Settings_ADSiteRepository.Get(IdentityID, ADSite)
        Dim Settings_ADSiteModel As New Settings_ADSiteModel
        Settings_ADSiteModel.ID = Settings_ADSite.ID
        Settings_ADSiteModel.ADSite = Settings_ADSite.ADSite

        Return Settings_ADSiteModel
    End Function


    Public Function Add(ByVal LocationID As Integer, ByVal ADSite As String) As Settings_ADSiteModel
        Dim Settings_ADSiteEntry As LocationIdentity_ADSite
        Dim Settings_ADSiteModel As New Settings_ADSiteModel

        ' Looking up the pair first keeps a site from being stored twice for one location. An
        ' existing row is returned as it stands.
        Settings_ADSiteEntry = _Settings_ADSiteRepository.Get(LocationID, ADSite)
        If IsNothing(Settings_ADSiteEntry) Then
            ' The location ID is written into the row's ID, and together with ADSite it forms the
            ' key that Get and Delete use.
            Dim newADSite As New LocationIdentity_ADSite With {.ID = LocationID, .ADSite = ADSite}
            newADSite = _Settings_ADSiteRepository.Add(newADSite)
            Settings_ADSiteModel.ID = newADSite.ID
            Settings_ADSiteModel.ADSite = newADSite.ADSite
        Else
            Settings_ADSiteModel.ID = Settings_ADSiteEntry.ID
            Settings_ADSiteModel.ADSite = Settings_ADSiteEntry.ADSite

        End If

        Return Settings_ADSiteModel

    End Function


    Public Function Edit(ByVal LocationID As Integer, ByVal OldADSite As String, ByVal NewADSite As String) As Settings_ADSiteModel

        ' Both names must be non-empty. Otherwise no row is deleted or added.
        If Not OldADSite = "" AndAlso Not NewADSite = "" Then
            ' Deleting first matters when the old and new names are equal. For example, Edit(5,
            ' "Hub", "Hub") removes the row, Add no longer finds it and writes it again, which
            ' leaves one row for 5 and "Hub".
            Me.Delete(LocationID, OldADSite)
            Return Me.Add(LocationID, NewADSite)
        End If
    End Function


    Public Function Delete(ByVal LocationID As Integer, ByVal ADSite As String) As Boolean
        Dim Deleted As Boolean = False

        ' The result is the repository's own report of whether a row was removed.
        Deleted = _Settings_ADSiteRepository.Delete(LocationID, ADSite)

        Return Deleted
    End Function

End Class
