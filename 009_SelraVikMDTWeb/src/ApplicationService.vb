''' <summary>
''' Looks up applications in an SCCM 2012 database and returns them as list models. The default
''' constructor points the repository at the configured SCCM database. Search always rebuilds the
''' repository from the server and credentials it is given, and that replacement stays in the field
''' for later calls on the same instance.
''' </summary>
Public Class ApplicationService

    Private _SCCM2012Repository As SCCM2012Repository

    Public Sub New()
        Dim con As String

        con = Utilities.GetSCCMDBConnectionString(Utilities.ConnectionStringType.SQLConnection)

        _SCCM2012Repository = New SCCM2012Repository(con)
    End Sub

    Public Sub New(SCCM2012Repository As SCCM2012Repository)
        _SCCM2012Repository = SCCM2012Repository
    End Sub

    Public Function Search(Servername As String, Databasename As String, IntegratedSecurity As Boolean, Username As String, Password As String, ApplicationCollectionID As String, SearchString As String) As IQueryable(Of ApplicationListModel)
        Dim con As String

        con = Utilities.CreateConnectionString(Servername, Databasename, IntegratedSecurity, Username, Password, Utilities.ConnectionStringType.SQLConnection)
        _SCCM2012Repository = New SCCM2012Repository(con)

        ' ID and name both take ApplicationName, so Distinct collapses repeated application names
        ' into a single entry.
        Return _SCCM2012Repository.Search(SearchString, ApplicationCollectionID, "").Select(Function(p) New ApplicationListModel With {
            .ApplicationID = p.ApplicationName,
            .ApplicationName = p.ApplicationName
        }).Distinct
    End Function

End Class
