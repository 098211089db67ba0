' Administers package assignments stored as settings rows, where each row ties a package name to
' an identity (computer, location, make/model or role) by type code, ID and sequence. The default
' constructor gives all five repositories one shared database context. That shared context lets
' the reference query join settings rows to the identity tables in a single query. Packages are
' addressed by name, so renaming or deleting a package touches every identity that uses it.
#Region "Imports"

Imports SelraVik.MDT.Model
Imports SelraVik.MDT.Web.MyRes
#End Region

Namespace Areas.Admin

    Public Class PackageService
        Private _Settings_PackageRepository As Settings_PackageRepository
        Private _ComputersRepository As ComputerRepository
        Private _LocationRepository As LocationRepository
        Private _RoleRepository As RoleRepository
        Private _MakeModelRepository As MakeModelRepository

        ''' <summary>
        ''' Every repository receives the same MDTEntities instance. Joins in GetPackageReferences
        ''' combine queries from different repositories, and LINQ to Entities can only compose those
        ''' when they come from one context.
        ''' </summary>
        Public Sub New()
            Dim mdtContext As New MDTEntities(Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection))
            _Settings_PackageRepository = New Settings_PackageRepository(mdtContext)
            _ComputersRepository = New ComputerRepository(mdtContext)
            _LocationRepository = New LocationRepository(mdtContext)
            _RoleRepository = New RoleRepository(mdtContext)
            _MakeModelRepository = New MakeModelRepository(mdtContext)
        End Sub

        ''' <summary>
        ''' Only the package repository is set here; the other four stay Nothing. An instance built
        ''' this way suits GetPackages and the delete and update methods, but not
        ''' GetPackageReferences.
        ''' </summary>
        Public Sub New(ByVal Settings_PackageRepository As Settings_PackageRepository)
            _Settings_PackageRepository = Settings_PackageRepository
        End Sub

        ''' <summary>
        ''' One settings row exists per identity assignment, so a package assigned to computer 3 and
        ''' role 7 yields two identical projections. Distinct collapses them to one entry, and the
        ''' final OrderBy sorts the distinct names.
        ''' </summary>
        Public Function GetPackages() As IQueryable(Of ElementDetailsModel)
            Dim packages = From a In _Settings_PackageRepository.Get.OrderBy(Function(a) a.Packages) _
                Select New ElementDetailsModel With {.Name = a.Packages, .Type = "Package"}

            Return packages.Distinct.OrderBy(Function(p) p.Name)
        End Function

        ''' <summary>
        ''' Returns a deferred query that runs when enumerated. Rows whose type code is not C, L, M
        ''' or R are dropped. So are rows whose ID has no matching identity, since each branch uses
        ''' an inner join.
        ''' </summary>
        Public Function GetPackageReferences(ByVal Package As String) As IEnumerable(Of Settings_ElementReferenceModel)
            Dim references As IQueryable(Of Settings_ElementReferenceModel)
            Dim tmpPackages = (From s In _Settings_PackageRepository.Get.Where(Function(s) s.Packages = Package))

            Dim computerReferences = (From Setting In tmpPackages.Where(Function(a) a.Type = "C")
                                      Join Identity In _ComputersRepository.Get() On Setting.ID Equals Identity.ID
                                      Select New Settings_ElementReferenceModel With {
                                          .IdentityID = Setting.ID,
                                          .IdentityType = "C",
                                          .IdentityTypeName = MDTResources.Computer,
                                          .IdentityName = Identity.Description,
                                          .ElementType = "Package",
                                          .ElementValue = Setting.Packages,
                                          .ElementSequence = Setting.Sequence})

            Dim locationReferences = (From Setting In tmpPackages.Where(Function(a) a.Type = "L")
                                      Join Identity In _LocationRepository.Get() On Setting.ID Equals Identity.ID
                                      Select New Settings_ElementReferenceModel With {
                                          .IdentityID = Setting.ID,
                                          .IdentityType = "L",
                                          .IdentityTypeName = MDTResources.Location,
                                          .IdentityName = Identity.Location,
                                          .ElementType = "Package",
                                          .ElementValue = Setting.Packages,
                                          .ElementSequence = Setting.Sequence})

            ' The display name joins Make and Model with a single space.
            Dim makeModelReferences = (From Setting In tmpPackages.Where(Function(a) a.Type = "M")
                                       Join Identity In _MakeModelRepository.Get() On Setting.ID Equals Identity.ID
                                       Select New Settings_ElementReferenceModel With {
                                           .IdentityID = Setting.ID,
                                           .IdentityType = "M",
                                           .IdentityTypeName = MDTResources.MakeModel,
                                           .IdentityName = String.Concat(Identity.Make, " ", Identity.Model),
                                           .ElementType = "Package",
                                           .ElementValue = Setting.Packages,
                                           .ElementSequence = Setting.Sequence})

            Dim roleReferences = (From Setting In tmpPackages.Where(Function(a) a.Type = "R")
                                  Join Identity In _RoleRepository.Get() On Setting.ID Equals Identity.ID
                                  Select New Settings_ElementReferenceModel With {
                                      .IdentityID = Setting.ID,
                                      .IdentityType = "R",
                                      .IdentityTypeName = MDTResources.Role,
                                      .IdentityName = Identity.Role,
                                      .ElementType = "Package",
                                      .ElementValue = Setting.Packages,
                                      .ElementSequence = Setting.Sequence})

            ' Union has set semantics, so two fully identical reference models would appear once.
            ' Rows from different branches differ in IdentityType and never merge.
            references = computerReferences.Union(locationReferences).Union(makeModelReferences).Union(roleReferences)

            Return references
        End Function

        Public Sub DeletePackage(ByVal Package As String)
            Dim PackageEntities = _Settings_PackageRepository.Get.Where(Function(a) a.Packages = Package)

            ' ToList materialises the matches first, so deleting entities does not disturb the
            ' enumeration of the query.
            For Each PackageEntity As Settings_Package In PackageEntities.ToList
                _Settings_PackageRepository.Delete(PackageEntity)
            Next
        End Sub

        Public Sub DeletePackageReference(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer)
            ' Only the first character of IdentityType is used as the key, so "C" and "Computer"
            ' both select computer rows. Type, ID and sequence together identify a single
            ' assignment. A missing row makes the call a no-op.
            Dim setting As Settings_Package = _Settings_PackageRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)

            If Not setting Is Nothing Then
                _Settings_PackageRepository.Delete(setting)
            End If
        End Sub

        ''' <summary>
        ''' Renames the package for every identity that references it; sequence and type are left
        ''' unchanged.
        ''' </summary>
        Public Sub UpdatePackage(ByVal OldPackage As String, ByVal NewPackage As String)
            Dim PackageEntities = _Settings_PackageRepository.Get.Where(Function(a) a.Packages = OldPackage)

            ' The list is taken before editing, so changing Packages does not alter the set being
            ' iterated.
            For Each PackageEntity As Settings_Package In PackageEntities.ToList
                PackageEntity.Packages = NewPackage
                _Settings_PackageRepository.Edit(PackageEntity)
            Next

        End Sub

    End Class

End Namespace
