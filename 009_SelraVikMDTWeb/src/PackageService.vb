' Searches an SCCM database for packages and turns each hit into a list model that puts the
' package's name, manufacturer, version and language next to its program name. The database is
' chosen on each call. Search builds a repository for the server and credentials it is given, so
' either constructor only sets the starting repository.
Imports System.Linq
Imports SelraVik.MDT.Model
Imports System.Web

Public Class PackageService

    Private _SCCM2007Repository As SCCM2007Repository

    Public Sub New()
        Dim ConnectionString As String = Utilities.GetSCCMDBConnectionString(Utilities.ConnectionStringType.SQLConnection)
        _SCCM2007Repository = New SCCM2007Repository(ConnectionString)
    End Sub

    Public Sub New(ByVal SCCM2007Repository As SCCM2007Repository)
        _SCCM2007Repository = SCCM2007Repository
    End Sub


    Public Function Search(ByVal Servername As String, ByVal Databasename As String, ByVal IntegratedSecurity As Boolean, ByVal Username As String, ByVal Password As String, ByVal SearchString As String) As IQueryable(Of PackageListModel)
        Dim SCCMConnectionString As String = Utilities.CreateConnectionString(Servername, Databasename, IntegratedSecurity, Username, Password, Utilities.ConnectionStringType.SQLConnection)
        ' The field is replaced here, so this instance keeps using the repository built for this
        ' server after the call returns.
        _SCCM2007Repository = New SCCM2007Repository(SCCMConnectionString)

        Dim packages = _SCCM2007Repository.Search(SearchString, "", "")

        ' The projection stays an IQueryable, so nothing runs until the caller enumerates the
        ' result.
        Return packages.Select(Function(p) New PackageListModel With {.PackageID = p.PackageID, _
                                .PackageName = p.v_Package.Name, _
                                .ProgramName = p.ProgramName, _
                                .Manufacturer = p.v_Package.Manufacturer, _
                                .Version = p.v_Package.Version, _
                                .Language = p.v_Package.Language})

    End Function

End Class
