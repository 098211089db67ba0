' Manages applications for the admin area. It lists them, finds which computers, locations,
' make/models and roles each is assigned to, and renames, deletes or unassigns them. The
' parameterless constructor builds every repository on one shared MDTEntities context, so queries
' from different repositories can be joined and their edits are tracked together. Assignments are
' Settings_Application rows keyed by identity type, identity ID and sequence, and most methods
' work on those rows. Synchronizing the application list itself is handed to the application
' repository.
Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web.MyRes

Namespace Areas.Admin

    Public Class ApplicationService

        Dim _Settings_ApplicationRepository As Settings_ApplicationRepository
        Dim _ApplicationRepository As ApplicationRepository

        Dim _ComputersRepository As ComputerRepository
        Dim _LocationRepository As LocationRepository
        Dim _RoleRepository As RoleRepository
        Dim _MakeModelRepository As MakeModelRepository

        Public Sub New()
            ' A single context is shared by every repository below, which lets the LINQ joins and
            ' unions in this class combine their queries.
            Dim EFConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
            Dim Context As MDTEntities = New MDTEntities(EFConnectionString)

            _Settings_ApplicationRepository = New Settings_ApplicationRepository(Context)
            _ApplicationRepository = New ApplicationRepository(Context)
            _ComputersRepository = New ComputerRepository(Context)
            _LocationRepository = New LocationRepository(Context)
            _RoleRepository = New RoleRepository(Context)
            _MakeModelRepository = New MakeModelRepository(Context)
        End Sub

        ''' <summary>
        ''' Only the settings repository is set here, and the other repositories stay Nothing. This
        ''' instance can therefore only run DeleteApplication, DeleteApplicationReference and
        ''' UpdateApplication.
        ''' </summary>
        Public Sub New(Settings_ApplicationRepository As Settings_ApplicationRepository)
            _Settings_ApplicationRepository = Settings_ApplicationRepository

        End Sub

        ''' <summary>
        ''' Builds a deferred query from two sources: named applications, plus settings values that
        ''' match no application ID. The search is a substring match, and the default empty string
        ''' keeps every name.
        ''' </summary>
        Public Function GetApplications(Optional ByVal SearchString As String = "") As IQueryable(Of ApplicationListModel)
            'Existing applications from app table
            Dim ExistingApps = From a In _ApplicationRepository.Get Order By a.Name Select New ApplicationListModel With {.ApplicationName = a.ApplicationID, .ApplicationID = a.ApplicationID}

            'Existing applications from settings assigned to non-existing application
            Dim SettingsApps = From a In _Settings_ApplicationRepository.Get Select New ApplicationListModel With {.ApplicationName = a.Applications, .ApplicationID = a.Applications}
            ' Both sides project the ID into both fields, so Except drops settings values equal to
            ' an existing application ID. For example, with application IDs {A1} and settings
            ' values {A1, X9}, only X9 remains as an orphan entry.
            SettingsApps = SettingsApps.Except(ExistingApps).Distinct

            'All applications
            Dim AllApps = From a In _ApplicationRepository.Get Select New ApplicationListModel With {.ApplicationName = a.Name, .ApplicationID = a.ApplicationID}
            ' Orphan entries show their raw settings value as the name, while real applications
            ' show their Name.
            AllApps = SettingsApps.Union(AllApps).Distinct

            Return (From a In AllApps Where a.ApplicationName.Contains(SearchString) Order By a.ApplicationName)
        End Function

        ''' <summary>
        ''' Settings with an ID that has no matching row in the identity table are dropped by the
        ''' inner joins. The result stays an unexecuted query until enumerated.
        ''' </summary>
        Public Function GetApplicationReferences(Application As String) As IEnumerable(Of Settings_ElementReferenceModel)
            'Retrieve application settings
            Dim AppSettings = From AppSetting In _Settings_ApplicationRepository.Get Where (AppSetting.Applications = Application)

            'Retrieve all applied Role Identity settings
            Dim ComputerSettings = From Setting In AppSettings Where Setting.Type = "C" Join Identity In _ComputersRepository.Get
                                  On Setting.ID Equals Identity.ID Select New Settings_ElementReferenceModel With
                                  {.IdentityID = Setting.ID, .IdentityType = "C", .IdentityTypeName = MDTResources.Computer, .IdentityName = Identity.Description, .ElementType = "Application", .ElementValue = Setting.Applications, .ElementSequence = Setting.Sequence}
            Dim LocationSettings = From Setting In AppSettings Where Setting.Type = "L" Join Identity In _LocationRepository.Get
                                 On Setting.ID Equals Identity.ID Select New Settings_ElementReferenceModel With
                                 {.IdentityID = Setting.ID, .IdentityType = "L", .IdentityTypeName = MDTResources.Location, .IdentityName = Identity.Location, .ElementType = "Application", .ElementValue = Setting.Applications, .ElementSequence = Setting.Sequence}
            Dim MakeModelSettings = From Setting In AppSettings Where Setting.Type = "M" Join Identity In _MakeModelRepository.Get
                                 On Setting.ID Equals Identity.ID Select New Settings_ElementReferenceModel With
                                 {.IdentityID = Setting.ID, .IdentityType = "M", .IdentityTypeName = MDTResources.MakeModel, .IdentityName = Identity.Make & " " & Identity.Model, .ElementType = "Application", .ElementValue = Setting.Applications, .ElementSequence = Setting.Sequence}
            Dim RoleSettings = From Setting In AppSettings Where Setting.Type = "R" Join Identity In _RoleRepository.Get
                               On Setting.ID Equals Identity.ID Select New Settings_ElementReferenceModel With
                               {.IdentityID = Setting.ID, .IdentityType = "R", .IdentityTypeName = MDTResources.Role, .IdentityName = Identity.Role, .ElementType = "Application", .ElementValue = Setting.Applications, .ElementSequence = Setting.Sequence}

            ' Union removes duplicate references across the four identity kinds.
            Return (ComputerSettings.Union(LocationSettings).Union(MakeModelSettings).Union(RoleSettings))
        End Function

        Public Sub DeleteApplication(Application As String)
            Dim Applications = From a In _Settings_ApplicationRepository.Get Where a.Applications = Application

            ' The matches are materialized first, so deleting rows does not affect the query being
            ' enumerated.
            For Each a In Applications.ToList
                _Settings_ApplicationRepository.Delete(a)
            Next

        End Sub

        Public Sub DeleteApplicationReference(IdentityType As String, IdentityID As Integer, Sequence As Integer)
            ' Only the first character is used as the type code, so "Computer" and "C" both look
            ' up type "C".
            Dim Application = _Settings_ApplicationRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)

            If Application IsNot Nothing Then
                _Settings_ApplicationRepository.Delete(Application)
            End If
        End Sub

        Public Sub UpdateApplication(OldApplication As String, NewApplication As String)
            Dim Applications = From a In _Settings_ApplicationRepository.Get Where a.Applications = OldApplication

            ' Every settings row pointing at the old value is re-pointed to the new one. The
            ' application table itself is not changed here.
            For Each a In Applications.ToList
                a.Applications = NewApplication
                _Settings_ApplicationRepository.Edit(a)
            Next

        End Sub

        ''' <summary>
        ''' UpdateOnly is passed straight to the repository.
        ''' </summary>
        Public Function SynchronizeApplications(Apps As List(Of SelraVik.MDT.Model.Application), Optional ByVal UpdateOnly As Boolean = False) As String
            Return _ApplicationRepository.SynchronizeApplications(Apps, UpdateOnly)
        End Function

    End Class

End Namespace
