Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Web.Mvc
Imports EntityResources
Imports SelraVik.MDT.Model

''' <summary>
''' Runs a Shared function inside a web application of its own (a new application domain hosted by
''' ASP.NET, with the program's assets/sql scripts) whose web.config holds the given application
''' settings, the way the web program reads them.
''' </summary>
Public Class SettingsDomain
    Implements IDisposable

    Private ReadOnly _Root As String = Path.Combine(Path.GetTempPath(), "MDT009_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _Runner As Runner

    ''' <param name="Settings">Key and value pairs.</param>
    Sub New(ParamArray Settings As String())
        Dim config = <configuration><appSettings/></configuration>
        For i = 0 To Settings.Length - 1 Step 2
            config.<appSettings>.Single.Add(<add key=<%= Settings(i) %> value=<%= Settings(i + 1) %>/>)
        Next
        Directory.CreateDirectory(Path.Combine(_Root, "bin"))
        config.Save(Path.Combine(_Root, "web.config"))
        For Each assembly In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            File.Copy(assembly, Path.Combine(_Root, "bin", Path.GetFileName(assembly)))
        Next
        For Each sqlFile In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "assets", "sql"))
            Directory.CreateDirectory(Path.Combine(_Root, "assets", "sql"))
            File.Copy(sqlFile, Path.Combine(_Root, "assets", "sql", Path.GetFileName(sqlFile)))
        Next
        _Runner = CType(System.Web.Hosting.ApplicationHost.CreateApplicationHost(GetType(Runner), "/", _Root & Path.DirectorySeparatorChar), Runner)
    End Sub

    Public Function Run(Of T)(Code As Func(Of T)) As T
        Return CType(_Runner.Invoke(Code.Method), T)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        AppDomain.Unload(_Runner.Domain)
        Directory.Delete(_Root, True)
    End Sub

    Public Class Runner
        Inherits MarshalByRefObject

        Public Function Invoke(Code As MethodInfo) As Object
            EntityResourceSupplier.Install()
            Return Code.Invoke(Nothing, Nothing)
        End Function

        Public ReadOnly Property Domain As AppDomain
            Get
                Return AppDomain.CurrentDomain
            End Get
        End Property
    End Class
End Class

''' <summary>
''' A fresh MDT database on the SQL Server stand-in (test.sh starts it), made by the web program's
''' own scripts, and the settings that point the web program at it.
''' </summary>
Public Class MDTDatabase
    Public Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("MDT_SQLSERVER"), "127.0.0.1,14330")
    Public ReadOnly Name As String = "MDT009_" & Guid.NewGuid.ToString("N").Substring(0, 8)
    Public ReadOnly EntityConnectionString As String

    Sub New()
        EntityResourceSupplier.Install()
        Create(Name)
        Using connection As New SqlConnection(Utilities.CreateConnectionString(Server, Name, False, "sa", "sa", Utilities.ConnectionStringType.SQLConnection))
            connection.Open()
            For Each sqlScript In {"BDDAdminDB.sql", "UpgradeMDTDB6.sql"}
                Using reader As New StreamReader(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "assets", "sql", sqlScript))
                    For Each batch In New SQLBatchReader(reader).ReadAll
                        Call New SqlCommand(batch, connection).ExecuteNonQuery()
                    Next
                End Using
            Next
        End Using
        EntityConnectionString = String.Format("metadata=res://*/MDT.csdl|res://*/MDT.ssdl|res://*/MDT.msl;provider=System.Data.SqlClient;provider connection string=""{0}""", Utilities.CreateConnectionString(Server, Name, False, "sa", "sa", Utilities.ConnectionStringType.EFConnection))
    End Sub

    Public Shared Sub Create(Name As String, ParamArray Statements As String())
        Using connection As New SqlConnection(Utilities.CreateConnectionString(Server, "master", False, "sa", "sa", Utilities.ConnectionStringType.SQLConnection))
            connection.Open()
            Call New SqlCommand("CREATE DATABASE [" & Name & "]", connection).ExecuteNonQuery()
            connection.ChangeDatabase(Name)
            For Each statement In Statements
                Call New SqlCommand(statement, connection).ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>The application settings of the web program for this database.</summary>
    Public Function Settings(EnhancedSecurity As Boolean) As String()
        Return {"EnhancedSecurity", EnhancedSecurity.ToString(), "MDTDBServer", Server, "MDTDBName", Name,
                "MDTDBIntegratedSecurity", "False", "MDTDBUser", "sa", "MDTDBPassword", "sa"}
    End Function
End Class

Public Module ModelBinding
    ''' <summary>An action's model parameter, bound from the posted fields and validated as MVC does.</summary>
    Public Function Bind(Of M)(Controller As Controller) As M
        Return CType(New DefaultModelBinder().BindModel(Controller.ControllerContext, New ModelBindingContext With {
            .ModelMetadata = ModelMetadataProviders.Current.GetMetadataForType(Nothing, GetType(M)),
            .ModelState = Controller.ModelState, .ValueProvider = Controller.ValueProvider}), M)
    End Function
End Module
