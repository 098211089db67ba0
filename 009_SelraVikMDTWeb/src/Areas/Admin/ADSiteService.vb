' Converts AD site records between the repository's ADSite entities and ADSiteDetailsModel
' objects, supporting filtered listing, lookup by SiteName, add, update-or-add and delete. Each
' instance holds one repository, either built from an MDTEntities context on the EF connection
' string or passed in. Values are copied with ValueInjecter, and after a write the stored entity
' is copied back into the caller's model, which is then returned.
Imports SelraVik.MDT.Model
Imports Omu.ValueInjecter
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class ADSiteService

        Private _ADSiteRepository As ADSiteRepository

        Public Sub New()
            Dim connStr As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)

            Dim context As New MDTEntities(connStr)
            _ADSiteRepository = New ADSiteRepository(context)
        End Sub

        Public Sub New(ADSiteRepository As ADSiteRepository)
            _ADSiteRepository = ADSiteRepository
        End Sub

        Public Function GetADSites(Optional ByVal filter As String = "") As IQueryable(Of ADSiteDetailsModel)
            Dim ADSites As IQueryable(Of ADSite) = _ADSiteRepository.Get()

            If Not (String.IsNullOrEmpty(filter)) Then
                ' A site is kept when its SiteName, Location or Description contains the filter
                ' text.
                ADSites = ADSites.Where(Function(f) f.SiteName.Contains(filter) Or _
                                                              f.Location.Contains(filter) Or _
                                                              f.Description.Contains(filter))
            End If

            ' The projection and sort stay an IQueryable, so they combine with the filter and run
            ' only when the caller enumerates the result.
            Return ADSites.Select(Function(s) New ADSiteDetailsModel() With {.SiteName = s.SiteName, .Location = s.Location, .Description = s.Description, .Hide = s.Hide}).OrderBy(Function(a) a.SiteName)
        End Function

        Public Function GetADSite(ByVal SiteName As String) As ADSiteDetailsModel
            Dim result As New ADSiteDetailsModel

            ' The outcome depends on SiteName: null or "" gives an empty model, an unknown name
            ' gives Nothing, and a found site gives a filled model.
            If Not (String.IsNullOrEmpty(SiteName)) Then
                Dim ADSite As ADSite = _ADSiteRepository.Get(SiteName)
                If (Not IsNothing(ADSite)) Then
                    result.InjectFrom(ADSite)
                Else
                    Return Nothing
                End If
            End If

            Return result
        End Function

        Public Function AddADSite(ByVal ADSite As ADSiteDetailsModel) As ADSiteDetailsModel
            If Not ADSite Is Nothing Then
                Dim ADSiteEntity As New ADSite()
                ADSiteEntity.InjectFrom(Of FlatLoopValueInjection)(ADSite)

                ADSiteEntity = _ADSiteRepository.Add(ADSiteEntity)

                ADSite.InjectFrom(Of FlatLoopValueInjection)(ADSiteEntity)
            End If

            ' A Nothing argument is returned unchanged, with no repository call.
            Return ADSite
        End Function

        Public Function UpdateADSite(ByVal ADSite As ADSiteDetailsModel) As ADSiteDetailsModel
            If Not ADSite Is Nothing Then
                Dim ADSiteEntity As ADSite = _ADSiteRepository.Get(ADSite.SiteName)

                If Not ADSiteEntity Is Nothing Then
                    ADSiteEntity.InjectFrom(Of FlatLoopValueInjection)(ADSite)
                    ADSiteEntity = _ADSiteRepository.Update(ADSiteEntity)
                    ADSite.InjectFrom(Of FlatLoopValueInjection)(ADSiteEntity)
                Else
                    ADSiteEntity = New ADSite()
                    ADSiteEntity.InjectFrom(Of FlatLoopValueInjection)(ADSite)
                    ADSiteEntity = _ADSiteRepository.Add(ADSiteEntity)
                    ADSite.InjectFrom(Of FlatLoopValueInjection)(ADSiteEntity)
                End If

            End If
            Return ADSite
        End Function

        Public Sub DeleteADSite(ByVal SiteName As String)
            ' A null or empty name is ignored, and nothing is deleted.
            If (Not String.IsNullOrEmpty(SiteName)) Then
                _ADSiteRepository.Delete(SiteName)
            End If
        End Sub
    End Class
End Namespace
