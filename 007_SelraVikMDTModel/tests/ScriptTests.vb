Imports System.Data.SqlClient
Imports Xunit

Public Class ScriptTests

    ''' <summary>
    ''' An MDT 2008 database (no Descriptions table) is brought up to date, and the front end's
    ''' script can run again on a database that already has its tables.
    ''' </summary>
    <Fact>
    Public Sub UpgradeScripts_BringAnOlderDatabaseUpToDateAndRunAgain()
        Dim connectionString = MDTDatabase.CreateDatabase()
        MDTDatabase.RunScripts(connectionString, "BDDAdminDB.sql")
        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Call New SqlCommand("DROP TABLE [dbo].[Descriptions]", connection).ExecuteNonQuery()
        End Using

        MDTDatabase.RunScripts(connectionString, "BDDAdminDB_Upgrade.sql", "UpgradeMDTDB6.sql", "UpgradeMDTDB6.sql")

        Using connection As New SqlConnection(connectionString)
            connection.Open()
            Dim tables = connection.GetSchema("Tables").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(2))).ToList
            Assert.Contains("Descriptions", tables)
            Assert.Contains("SCCMSite", tables)
            Assert.Equal(1, CInt(New SqlCommand("SELECT COUNT(*) FROM [dbo].[Groups]", connection).ExecuteScalar()))
        End Using
    End Sub

End Class
