' Lists the user databases on a SQL Server instance, using connection details typed in by an
' administrator. GetDatabases builds a connection string, runs sp_databases, drops the system
' databases and returns the rest. On missing input or any failure, it returns whatever it has
' gathered so far instead of throwing, so callers always get a list back.
Imports SelraVik.MDT.Model
Imports System.Data.SqlClient

Namespace Areas.Admin
    Public Class MDTConfService
        Sub New()
        End Sub

        ''' <summary>
        ''' The repository argument is not kept, and neither constructor does anything.
        ''' </summary>
        Sub New(ByVal SCCMSiteRepository As SCCMSiteRepository)
        End Sub


        Public Function GetDatabases(ByVal Server As String, ByVal Database As String, ByVal Username As String, ByVal Password As String, ByVal IntegratedSecurity As Boolean) As List(Of String)
            Dim connectionString As String
            Dim builder As New SqlConnectionStringBuilder()
            Dim databases As New List(Of String)

            ' Without a server there is nothing to connect to, so an empty list is returned.
            If Not String.IsNullOrEmpty(Server) Then
                builder.DataSource = Server
            Else
                Return databases
            End If

            ' The database is optional and only sets the initial catalog.
            If Not String.IsNullOrEmpty(Database) Then
                builder.InitialCatalog = Database
            End If
            ' Integrated security takes precedence over a user name. With neither, an empty list
            ' is returned. A Nothing password becomes an empty one.
            If IntegratedSecurity Then
                builder.IntegratedSecurity = True
            ElseIf Not String.IsNullOrEmpty(Username) Then
                builder.UserID = Username
                builder.Password = If(Password, "")
            Else
                Return databases
            End If
            connectionString = builder.ConnectionString

            If Not String.IsNullOrEmpty(connectionString) Then
                Try

                    Using connection As SqlConnection = New SqlConnection(connectionString)
                    Dim initialState As ConnectionState = connection.State
                    connection.Open()
                    ' Reading starts only once the connection reports Open.
                    If (connection.State = ConnectionState.Open) Then
                        Using databasesCommand As SqlCommand = New SqlCommand()
                        databasesCommand.Connection = connection
                        databasesCommand.CommandType = CommandType.StoredProcedure
                        databasesCommand.CommandText = "sp_databases"

                        Using reader As SqlDataReader = databasesCommand.ExecuteReader()

                        While reader.Read()
                            ' sp_databases returns the database name in its first column.
                            Dim database1 As String = reader.GetString(0)
                            ' master, model, msdb and tempdb are left out.
                            If database1 <> "master" AndAlso database1 <> "model" AndAlso database1 <> "msdb" AndAlso database1 <> "tempdb" Then
                                databases.Add(database1)
                            End If
                        End While
                        End Using
                        End Using

                        connection.Close()
                    End If
                    End Using
                Catch ex As SqlException
                    ' Both handlers log the message and the inner exception under the same trace
                    ' category, then return the names gathered so far. If reading failed partway,
                    ' that list is partial.
                    Trace.WriteLine(ex.Message, "TestDatabaseConnection")
                    Trace.WriteLine(ex.InnerException, "TestDatabaseConnection")

                    Return databases
                Catch ex As Exception
                    Trace.WriteLine(ex.Message, "TestDatabaseConnection")
                    Trace.WriteLine(ex.InnerException, "TestDatabaseConnection")

                    Return databases
                End Try
            End If
            Return databases
        End Function
    End Class
End Namespace
