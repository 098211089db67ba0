Imports System.Data.SqlClient
Imports SelraVik.MDT.Monitoring.Model
Imports Xunit

''' <summary>
''' Monitoring events read through MDTMonitoringContext from a database on the SQL Server stand-in
''' (test.sh starts it; MDT_SQLSERVER names another server).
''' </summary>
Public Class MonitoringEventRepositoryTests

    ''' <summary>
    ''' Builds a throwaway database for this run, so the result never depends on rows left by other
    ''' runs or tests.
    ''' </summary>
    <Fact>
    Public Sub Get_ReadsTheStoredEvents()
        EntityResources.EntityResourceSupplier.Install()
        ' GetEnvironmentVariable gives Nothing when the variable is unset, so If falls back to the
        ' local server on port 14330.
        Dim server = If(Environment.GetEnvironmentVariable("MDT_SQLSERVER"), "127.0.0.1,14330")
        ' The name takes the first 8 characters of a GUID in "N" format (no dashes), which keeps
        ' parallel runs from colliding.
        Dim name = "MDT008_" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' The catalog goes last, so one prefix serves both master, to create the database, and the
        ' new database itself.
        Dim login = "Data Source=" & server & ";User ID=sa;Password=sa;Initial Catalog="
        Using connection As New SqlConnection(login & "master")
            connection.Open()
            Call New SqlCommand("CREATE DATABASE [" & name & "]", connection).ExecuteNonQuery()
        End Using
        Using connection As New SqlConnection(login & name)
            connection.Open()
            ' IDENTITY(1,1) numbers the two inserted rows 1 and 2, which both assertions below
            ' rely on.
            Call New SqlCommand("CREATE TABLE [dbo].[MonitoringEvents] ([ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY)", connection).ExecuteNonQuery()
            Call New SqlCommand("INSERT INTO [dbo].[MonitoringEvents] DEFAULT VALUES", connection).ExecuteNonQuery()
            Call New SqlCommand("INSERT INTO [dbo].[MonitoringEvents] DEFAULT VALUES", connection).ExecuteNonQuery()
        End Using

        Dim repository As New MonitoringEventRepository(login & name)
        ' OrderBy keeps the check independent of the order the rows come back in. Then a filtered
        ' query must find exactly one event, ID 2, above 1.
        Assert.Equal({1, 2}, repository.Get().OrderBy(Function(e) e.ID).Select(Function(e) e.ID).ToArray)
        Assert.Equal(2, repository.Get().Where(Function(e) e.ID > 1).Single.ID)
    End Sub

    <Fact>
    Public Sub EmptyConnectionString_LeavesRepositoryWithoutContext()
        ' The test expects an empty connection string to leave the repository with no context, so
        ' Get throws NullReferenceException.
        Dim repository As New MonitoringEventRepository("")
        Assert.Throws(Of NullReferenceException)(Function() repository.Get())
    End Sub

End Class
