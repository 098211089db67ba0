' Reads and maintains the role assignments held in the settings role table. GetRoles and
' GetRoleReferences join those assignments to the computer, location, make/model and role identity
' tables through repositories that share one entity context. DeleteRole, DeleteRoleReference and
' UpdateRole change the assignments through the settings repository alone. Queries stay deferred
' until they are enumerated, apart from GetRoleReferences, which runs its combined query before
' returning.
Imports SelraVik.MDT.Model
Imports System.Data
Imports SelraVik.ConfigMgr
Imports Res = SelraVik.MDT.Web.MyRes.MDTResources

Namespace Areas.Admin
    Public Class RoleService

        Private _Settings_RoleRepository As Settings_RoleRepository
        Private _ComputersRepository As ComputerRepository
        Private _LocationRepository As LocationRepository
        Private _RoleRepository As RoleRepository
        Private _MakeModelRepository As MakeModelRepository

        ''' <summary>
        ''' All five repositories get the same context, so the joins in GetRoles and
        ''' GetRoleReferences can run as one database query.
        ''' </summary>
        Sub New()
            Dim context As New MDTEntities(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))

            _Settings_RoleRepository = New Settings_RoleRepository(context)
            _ComputersRepository = New ComputerRepository(context)
            _LocationRepository = New LocationRepository(context)
            _RoleRepository = New RoleRepository(context)
            _MakeModelRepository = New MakeModelRepository(context)
        End Sub

        ''' <summary>
        ''' Only the settings repository is assigned here, so this instance suits only the methods
        ''' that touch nothing else: DeleteRole, DeleteRoleReference and UpdateRole.
        ''' </summary>
        Sub New(ByVal Settings_RoleRepository As Settings_RoleRepository)
            _Settings_RoleRepository = Settings_RoleRepository
        End Sub

        ''' <summary>
        ''' Yields each role name that has at least one settings row, paired with the ID of a role
        ''' identity that has the same name.
        ''' </summary>
        Public Function GetRoles() As IQueryable(Of RoleDetailsModel)
            Dim Settings As IQueryable(Of Settings_Role) = _Settings_RoleRepository.Get
            Dim Roles As IQueryable(Of RoleIdentity) = _RoleRepository.Get

            ' Each settings row yields one model, so a role assigned to several identities repeats
            ' until Distinct collapses the identical Type, Name and RoleID values into one entry.
            ' For example, "Web" on a computer and on a location gives one result.
            Dim Result As IQueryable(Of RoleDetailsModel) = Settings.GroupJoin(Roles, _
                            Function(sRole) sRole.Role,
                            Function(DBRole) DBRole.Role,
                             Function(sRole, RoleCollection) New RoleDetailsModel With {
                                            .Type = "Role",
                                            .Name = sRole.Role,
                                            .RoleID = RoleCollection.FirstOrDefault.ID}).Distinct()

            Return Result
        End Function


        ''' <summary>
        ''' Lists role names from the role identity table rather than from the assignments, so roles
        ''' with no settings rows are included.
        ''' </summary>
        Public Function GetDBRoles() As IQueryable(Of ElementDetailsModel)
            Dim Roles As IOrderedQueryable(Of RoleIdentity) = _RoleRepository.Get.OrderBy(Function(a) a.Role)
            Dim Result As IQueryable(Of ElementDetailsModel)

            ' The OrderBy after Distinct is the one that sets the returned order, alphabetical by
            ' name.
            Result = Roles.Select(Function(a) New ElementDetailsModel With {.Name = a.Role,
                                                                        .Type = "Role"}).Distinct().OrderBy(Function(a) a.Name)

            Return Result
        End Function


        ''' <summary>
        ''' Finds every identity that has Role assigned, one entry per settings row, labelled with
        ''' the identity kind's resource name and its display name.
        ''' </summary>
        Public Function GetRoleReferences(ByVal Role As String) As IEnumerable(Of Settings_ElementReferenceModel)
            Dim Settings As IQueryable(Of Settings_Role)
            Dim ComputerRoles As IQueryable(Of Settings_ElementReferenceModel)
            Dim ComputerQuery As IQueryable(Of ComputerIdentity) = _ComputersRepository.Get
            Dim LocationRoles As IQueryable(Of Settings_ElementReferenceModel)
            Dim LocationQuery As IQueryable(Of LocationIdentity) = _LocationRepository.Get
            Dim MakeModelRoles As IQueryable(Of Settings_ElementReferenceModel)
            Dim MakeModelQuery As IQueryable(Of MakeModelIdentity) = _MakeModelRepository.Get
            Dim RoleRoles As IQueryable(Of Settings_ElementReferenceModel)
            Dim RoleQuery As IQueryable(Of RoleIdentity) = _RoleRepository.Get

            ' Stays a deferred query that each of the four branches below filters by its own type
            ' code.
            Settings = (From s In _Settings_RoleRepository.Get
                Where (s.Role = Role))

            '###############################################################
            '# Computers
            '###############################################################
            ComputerRoles = (From Setting In Settings.Where(Function(a) a.Type = "C")
                        Join Identity In ComputerQuery On Setting.ID Equals Identity.ID
                        Select New Settings_ElementReferenceModel With {
                            .IdentityID = Setting.ID,
                            .IdentityType = "C",
                            .IdentityTypeName = Res.Computer,
                            .IdentityName = Identity.Description,
                            .ElementType = "Role",
                            .ElementValue = Setting.Role,
                            .ElementSequence = Setting.Sequence})


            '###############################################################
            '# Locations
            '###############################################################
            LocationRoles = (From Setting In Settings.Where(Function(a) a.Type = "L")
                        Join Identity In LocationQuery On Setting.ID Equals Identity.ID
                        Select New Settings_ElementReferenceModel With {
                            .IdentityID = Setting.ID,
                            .IdentityType = "L",
                            .IdentityTypeName = Res.Location,
                            .IdentityName = Identity.Location,
                            .ElementType = "Role",
                            .ElementValue = Setting.Role,
                            .ElementSequence = Setting.Sequence})

            '###############################################################
            '# Make/Models
            '###############################################################
            MakeModelRoles = (From Setting In Settings.Where(Function(a) a.Type = "M")
                             Join Identity In MakeModelQuery On Setting.ID Equals Identity.ID
                             Select New Settings_ElementReferenceModel With {
                                 .IdentityID = Setting.ID,
                                 .IdentityType = "M",
                                 .IdentityTypeName = Res.MakeModel,
                                 .IdentityName = String.Concat(Identity.Make, " ", Identity.Model),
                                 .ElementType = "Role",
                                 .ElementValue = Setting.Role,
                                 .ElementSequence = Setting.Sequence})

            '###############################################################
            '# Roles
            '###############################################################
            RoleRoles = (From Setting In Settings.Where(Function(a) a.Type = "R")
                         Join Identity In RoleQuery On Setting.ID Equals Identity.ID
                         Select New Settings_ElementReferenceModel With {
                            .IdentityID = Setting.ID,
                            .IdentityType = "R",
                            .IdentityTypeName = Res.Role,
                            .IdentityName = Identity.Role,
                            .ElementType = "Role",
                            .ElementValue = Setting.Role,
                            .ElementSequence = Setting.Sequence})


            ' Nothing runs until ToList. Union sends one combined query and drops rows that are
            ' exactly identical.
            Return New List(Of Settings_ElementReferenceModel)(ComputerRoles.Union(LocationRoles).Union(MakeModelRoles).Union(RoleRoles).ToList())
        End Function

        ''' <summary>
        ''' Removes every assignment of Role, whichever identity holds it. The role identity table
        ''' is left untouched.
        ''' </summary>
        Public Sub DeleteRole(ByVal Role As String)
            Dim Settings As IQueryable(Of Settings_Role)
            Settings = (From s In _Settings_RoleRepository.Get
                Where(s.Role = Role))

            ' ToList loads all matching rows first, so the loop does not enumerate a live query
            ' while rows are deleted.
            For Each Setting As Settings_Role In Settings.ToList
                _Settings_RoleRepository.Delete(Setting)
            Next
        End Sub


        Public Sub DeleteRoleReference(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer)
            ' Left keeps only the first character, so either "C" or "Computer" looks up type code
            ' "C". Type, ID and sequence together pick one settings row.
            Dim Setting As Settings_Role = _Settings_RoleRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)

            ' A reference that no longer exists is ignored rather than raising an error.
            If Setting IsNot Nothing Then
                _Settings_RoleRepository.Delete(Setting)
            End If
        End Sub

        ''' <summary>
        ''' Renames the role on every assignment that uses OldRole. Rows in the role identity table
        ''' keep the old name.
        ''' </summary>
        Public Sub UpdateRole(ByVal OldRole As String, ByVal NewRole As String)
            Dim Settings As IQueryable(Of Settings_Role)
            Settings = (From s In _Settings_RoleRepository.Get
                Where(s.Role = OldRole))

            ' The rows are loaded before editing, because changing Role would otherwise alter the
            ' set that the query filters on.
            For Each Setting As Settings_Role In Settings.ToList
                Setting.Role = NewRole
                _Settings_RoleRepository.Edit(Setting)
            Next
        End Sub


    End Class
End Namespace
