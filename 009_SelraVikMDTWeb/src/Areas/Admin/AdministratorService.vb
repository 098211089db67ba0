' Manages administrator entries stored as Settings_Administrator rows, where each row ties an
' administrator name to an identity through a one-letter type (C, L, M or R), an ID and a sequence
' number. The default constructor opens one MDTEntities context and shares it among five
' repositories, so their queries can be joined in a single LINQ expression. Every method starts
' from the settings repository's Get() query and filters it by administrator name or key. It then
' either projects rows into view models or loads them into memory and edits or deletes them one at
' a time.
Imports System.Linq.Expressions
Imports SelraVik.MDT.Model

Namespace Areas.Admin
    Public Class AdministratorService
        Private _Settings_AdministratorRepository As Settings_AdministratorRepository
        Private _ComputersRepository As ComputerRepository
        Private _LocationRepository As LocationRepository
        Private _RoleRepository As RoleRepository
        Private _MakeModelRepository As MakeModelRepository

        Public Sub New()
            ' One context built from the EF connection string backs all five repositories; joins
            ' across repositories built on separate contexts could not be combined into one query.
            Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
            Dim Data As New MDTEntities(ConnectionString)
            Me._Settings_AdministratorRepository = New Settings_AdministratorRepository(Data)
            Me._ComputersRepository = New ComputerRepository(Data)
            Me._LocationRepository = New LocationRepository(Data)
            Me._RoleRepository = New RoleRepository(Data)
            Me._MakeModelRepository = New MakeModelRepository(Data)
        End Sub

        ''' <summary>
        ''' Only the settings repository is set here, and the other four stay Nothing, so only the
        ''' methods that use the settings repository alone can run after this constructor.
        ''' </summary>
        Public Sub New(ByVal Settings_AdministratorRepository As Settings_AdministratorRepository)
            Me._Settings_AdministratorRepository = Settings_AdministratorRepository
        End Sub

        Public Function GetAdministrators() As System.Linq.IQueryable(Of ElementDetailsModel)

            ' Distinct compares the projected Name and Type, so each administrator appears once
            ' however many identities use it; for example, rows naming the same administrator for
            ' a computer and a role yield one entry, and the list is then sorted by name.
            Return _Settings_AdministratorRepository.Get() _
                .Select(Function(a) New ElementDetailsModel() With {.Name = a.Administrators, .Type = "Administrator"}) _
                .Distinct() _
                .OrderBy(Function(e) e.Name)


        End Function

        Public Function GetAdministratorReferences(ByVal Administrator As String) As IEnumerable(Of Settings_ElementReferenceModel)
            Dim Computers As IQueryable(Of ComputerIdentity) = _ComputersRepository.Get()
            Dim Locations As IQueryable(Of LocationIdentity) = _LocationRepository.Get()
            Dim MakeModels As IQueryable(Of MakeModelIdentity) = _MakeModelRepository.Get()
            Dim Roles As IQueryable(Of RoleIdentity) = _RoleRepository.Get()
            Dim Settings As IQueryable(Of Settings_Administrator) = _Settings_AdministratorRepository.Get()

            ' This filtered query is reused by the four queries below and is not run until the
            ' combined result is enumerated.
            Dim Data As IQueryable(Of Settings_Administrator) = Settings.Where(Function(s) s.Administrators = Administrator)
            ' The inner join drops type "C" rows whose ID matches no computer, so references to
            ' missing identities never show up.
            Dim result1 = (From Setting In Data _
                        Where (Setting.Type = "C") _
                        Join Identity In Computers On Setting.ID Equals Identity.ID _
                    Select New Settings_ElementReferenceModel() With {.IdentityID = Setting.ID, _
                                                      .IdentityType = "C", _
                                                      .IdentityTypeName = MyRes.MDTResources.Computer, _
                                                      .IdentityName = Identity.Description, _
                                                      .ElementType = "Administrator", _
                                                      .ElementValue = Setting.Administrators, _
                                                      .ElementSequence = Setting.Sequence})

            ' Same pattern for locations; the identity name comes from the Location column.
            Dim result2 = (From Setting In Data _
                        Where (Setting.Type = "L") _
                        Join Identity In Locations On Setting.ID Equals Identity.ID _
                    Select New Settings_ElementReferenceModel() With {.IdentityID = Setting.ID, _
                                                      .IdentityType = "L", _
                                                      .IdentityTypeName = MyRes.MDTResources.Location, _
                                                      .IdentityName = Identity.Location, _
                                                      .ElementType = "Administrator", _
                                                      .ElementValue = Setting.Administrators, _
                                                      .ElementSequence = Setting.Sequence})


            ' For make/model identities the name is built from two columns, so Make "X" and Model
            ' "Y" display as "X Y".
            Dim result3 = (From Setting In Data _
                        Where (Setting.Type = "M") _
                        Join Identity In MakeModels On Setting.ID Equals Identity.ID _
                    Select New Settings_ElementReferenceModel() With {.IdentityID = Setting.ID, _
                                                      .IdentityType = "M", _
                                                      .IdentityTypeName = MyRes.MDTResources.MakeModel, _
                                                      .IdentityName = Identity.Make + " " + Identity.Model, _
                                                      .ElementType = "Administrator", _
                                                      .ElementValue = Setting.Administrators, _
                                                      .ElementSequence = Setting.Sequence})

            ' Same pattern for roles; any type letter other than C, L, M or R is never returned.
            Dim result4 = (From Setting In Data _
                        Where (Setting.Type = "R") _
                        Join Identity In Roles On Setting.ID Equals Identity.ID _
                    Select New Settings_ElementReferenceModel() With {.IdentityID = Setting.ID, _
                                                      .IdentityType = "R", _
                                                      .IdentityTypeName = MyRes.MDTResources.Role, _
                                                      .IdentityName = Identity.Role, _
                                                      .ElementType = "Administrator", _
                                                      .ElementValue = Setting.Administrators, _
                                                      .ElementSequence = Setting.Sequence})

            ' Union removes duplicate models across the four sets, unlike Concat, and the whole
            ' expression stays one deferred query against the shared context.
            Return result1.Union(result2).Union(result3).Union(result4)
        End Function

        Public Sub DeleteAdministrator(ByVal Administrator As String)
            Dim Settings As IQueryable(Of Settings_Administrator) = _Settings_AdministratorRepository.Get()
            Dim Data As IQueryable(Of Settings_Administrator) = Settings.Where(Function(a) a.Administrators = Administrator)

            ' ToList loads the matching rows first, so the loop does not enumerate a live query
            ' while rows are being removed.
            For Each Setting As Settings_Administrator In Data.ToList()
                _Settings_AdministratorRepository.Delete(Setting)
            Next
        End Sub

        Public Sub DeleteAdministratorReference(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer)
            Dim Setting As Settings_Administrator
            ' Only the first character of IdentityType is used as the key, so "Location" and "L"
            ' both look up type L rows by ID and sequence.
            Setting = _Settings_AdministratorRepository.Get(CChar(Left(IdentityType, 1)), IdentityID, Sequence)

            ' A key that matches no row is ignored rather than treated as an error.
            If Setting IsNot Nothing Then
                _Settings_AdministratorRepository.Delete(Setting)
            End If
        End Sub

        Public Sub UpdateAdministrator(ByVal OldAdministrator As String, ByVal NewAdministrator As String)
            Dim Settings As IQueryable(Of Settings_Administrator) = _Settings_AdministratorRepository.Get()
            Dim Data As IQueryable(Of Settings_Administrator) = Settings.Where(Function(a) a.Administrators = OldAdministrator)

            ' Rows are loaded before editing for the same reason as in DeleteAdministrator;
            ' renaming to a name already in use merges both sets of rows under one entry in
            ' GetAdministrators.
            For Each Setting As Settings_Administrator In Data.ToList()
                Setting.Administrators = NewAdministrator
                _Settings_AdministratorRepository.Edit(Setting)
            Next
        End Sub

    End Class
End Namespace
