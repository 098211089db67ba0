Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>
''' A fresh MDT database on the SQL Server stand-in (test.sh starts it; MDT_SQLSERVER names another
''' server), made by the MDT database script and 005's own script.
''' </summary>
Public Class MDTDatabase

    Public ReadOnly ConnectionString As String

    Sub New()
        Dim server = If(Environment.GetEnvironmentVariable("MDT_SQLSERVER"), "127.0.0.1,14330")
        Dim name = "MDT005_" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim login = "Data Source=" & server & ";User ID=sa;Password=sa;Initial Catalog="

        Using connection As New SqlConnection(login & "master")
            connection.Open()
            Call New SqlCommand("CREATE DATABASE [" & name & "]", connection).ExecuteNonQuery()
        End Using

        ConnectionString = login & name
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            For Each script In {"BDDAdminDB.sql", "SelraVikDeploymentMDT.sql"}
                For Each batch In Regex.Split(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, script)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim <> "" Then Call New SqlCommand(batch, connection).ExecuteNonQuery()
                Next
            Next
        End Using
    End Sub

End Class
