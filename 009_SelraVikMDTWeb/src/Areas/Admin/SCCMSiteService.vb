Imports Omu.ValueInjecter

Namespace Areas.Admin
    Public Class SCCMSiteService

        ''' <summary>
        ''' Every read and write in this service goes through this repository, supplied by one of
        ''' the two constructors.
        ''' </summary>
        Private _SCCMSiteRepository As Model.SCCMSiteRepository

        Public Sub New()

            ' The parameterless constructor builds its own Entity Framework context from the
            ' EF-style connection string; the other constructor lets a caller supply a ready
            ' repository instead.
            Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)

            Dim context As New Model.MDTEntities(ConnectionString)
            _SCCMSiteRepository = New Model.SCCMSiteRepository(context)

        End Sub

        Public Sub New(SCCMSiteRepository As Model.SCCMSiteRepository)
            _SCCMSiteRepository = SCCMSiteRepository
        End Sub

        Public Function GetSCCMSites() As IQueryable(Of SCCMSiteDetailsModel)
            ' The query is ordered by SiteCode and projected but not executed here, so any
            ' filtering or paging a caller adds is composed into the same query. The projection
            ' includes both Password and DBPassword.
            Return _SCCMSiteRepository.Get.OrderBy(Function(a) a.SiteCode).Select(Function(s) New SCCMSiteDetailsModel With _
                                                                                 {
                                                                                     .SiteCode = s.SiteCode,
                                                                                     .SiteName = s.SiteName,
                                                                                     .ServerName = s.ServerName,
                                                                                     .Username = s.Username,
                                                                                     .Password = s.Password,
                                                                                     .IntegratedSecurity = s.IntegratedSecurity,
                                                                                     .DBServer = s.DBServer,
                                                                                     .DBName = s.DBName,
                                                                                     .DBUsername = s.DBUsername,
                                                                                     .DBPassword = s.DBPassword,
                                                                                     .DBIntegratedSecurity = s.DBIntegratedSecurity,
                                                                                     .Default = s.Default,
                                                                                     .ProviderVersion = s.ProviderVersion,
                                                                                     .ApplicationCollectionID = s.ApplicationCollectionID
                                                                                     })
        End Function

        ''' <summary>
        ''' There are three outcomes: a null or empty SiteCode returns a new, empty model rather
        ''' than Nothing; a code with no matching entity returns Nothing; a match has its same-named
        ''' properties copied in by InjectFrom.
        ''' </summary>
        Public Function GetSCCMSite(SiteCode As String) As SCCMSiteDetailsModel
            Dim SCCMSite As New SCCMSiteDetailsModel
            If Not String.IsNullOrEmpty(SiteCode) Then
                Dim entity As Model.SCCMSite = _SCCMSiteRepository.Get(SiteCode)

                If Not IsNothing(entity) Then
                    SCCMSite.InjectFrom(entity)
                Else
                    Return Nothing
                End If
            End If
            Return SCCMSite
        End Function


        Public Function AddSCCMSite(SCCMSite As SCCMSiteDetailsModel) As SCCMSiteDetailsModel

            If SCCMSite IsNot Nothing Then
                Dim entity As New Model.SCCMSite
                ' FlatLoopValueInjection copies properties by matching names from the model to a
                ' fresh entity before it is handed to Add.
                entity.InjectFrom(Of FlatLoopValueInjection)(SCCMSite)

                entity = _SCCMSiteRepository.Add(entity)

                ' Values are copied back from the entity that Add returns, so anything the
                ' repository set or changed reaches the caller in the same model instance. A
                ' Nothing argument is returned as Nothing.
                SCCMSite.InjectFrom(Of FlatLoopValueInjection)(entity)
                'Actualize SCCMSite and copy new data
            End If
            Return SCCMSite
        End Function

        Public Function UpdateSCCMSite(SCCMSite As SCCMSiteDetailsModel) As SCCMSiteDetailsModel
            If SCCMSite IsNot Nothing Then
                ' The site is found by SiteCode. If none exists, the input model comes back
                ' unchanged with no error, which looks the same to the caller as a successful
                ' update.
                Dim updated As Model.SCCMSite = _SCCMSiteRepository.Get(SCCMSite.SiteCode)

                If updated IsNot Nothing Then
                    updated.InjectFrom(Of FlatLoopValueInjection)(SCCMSite)

                    updated = _SCCMSiteRepository.Update(updated)

                    SCCMSite.InjectFrom(Of FlatLoopValueInjection)(updated)
                End If
            End If
            Return SCCMSite
        End Function


        Public Sub DeleteSCCMSite(SiteCode As String)
            ' A null or empty code is ignored; nothing is deleted and nothing is reported.
            If Not String.IsNullOrEmpty(SiteCode) Then
                _SCCMSiteRepository.Delete(SiteCode)
            End If
        End Sub


    End Class
End Namespace
