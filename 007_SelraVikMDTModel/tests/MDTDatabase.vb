Imports System.Data.SqlClient
Imports System.IO
Imports SelraVik.MDT.Model

''' <summary>
''' A fresh MDT database on the SQL Server stand-in (test.sh starts it; MDT_SQLSERVER names another
''' server), made by the web program's database scripts the way MDTHub runs them.
''' </summary>
Public Class MDTDatabase

    Public ReadOnly ConnectionString As String
    Public ReadOnly EntityConnectionString As String

    Sub New()
        EntityResources.EntityResourceSupplier.Install()
        ConnectionString = CreateDatabase()
        RunScripts(ConnectionString, "BDDAdminDB.sql", "UpgradeMDTDB6.sql")
        EntityConnectionString = String.Format("metadata=res://*/MDT.csdl|res://*/MDT.ssdl|res://*/MDT.msl;provider=System.Data.SqlClient;provider connection string="";{0};MultipleActiveResultSets=True"";", ConnectionString)
    End Sub

    Public Shared Function CreateDatabase() As String
        Dim server = If(Environment.GetEnvironmentVariable("MDT_SQLSERVER"), "127.0.0.1,14330")
        Dim name = "MDT007_" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim login = "Data Source=" & server & ";User ID=sa;Password=sa;Initial Catalog="

        Using connection As New SqlConnection(login & "master")
            connection.Open()
            Call New SqlCommand("CREATE DATABASE [" & name & "]", connection).ExecuteNonQuery()
        End Using
        Return login & name
    End Function

    ''' <summary>
    ''' Runs the scripts batch by batch, the way the web program's MDTHub does.
    ''' </summary>
    Public Shared Sub RunScripts(ConnectionString As String, ParamArray Scripts As String())
        Using connection As New SqlConnection(ConnectionString)
            connection.Open()
            For Each script In Scripts
                Using reader As New StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, script))
                    For Each batch In New SQLBatchReader(reader).ReadAll
                        Call New SqlCommand(batch, connection).ExecuteNonQuery()
                    Next
                End Using
            Next
        End Using
    End Sub

End Class
