' Builds Entity Framework queries over SCCM 2007 programs joined to their packages. A constructor
' either opens an SCCM2007Entities context from a connection string or adopts one passed in.
' Search then chains filters onto that shared context. The query it returns is deferred and runs
' only when the caller enumerates it.
Imports System
Imports System.Linq
Imports System.Data
Imports System.Data.Entity
Imports System.Data.Objects.SqlClient

Imports Omu.ValueInjecter

Public Class SCCM2007Repository
    Private ReadOnly context As SCCM2007Entities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' An empty string leaves context unset, so Search needs a non-empty string here or a non-null
    ''' context from the other constructor. Errors are logged and rethrown.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new SCCM2007Repository")

                context = New SCCM2007Entities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate SCCM2007Repository.")
            End If

        Catch ex As Exception
            logger.ErrorException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adopts an existing context; exceptions here are logged at debug level and not rethrown.
    ''' </summary>
    Public Sub New(ByVal MDTContext As SCCM2007Entities)
        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new SCCM2007Repository")

                context = MDTContext
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate SCCM2007Repository.")
            End If

        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub

    Public Function Search(searchstring As String, Include As String, Exclude As String) As IQueryable(Of v_Program)
        Dim predicate_include As String = Include
        Dim predicate_exclude As String = Exclude
        Dim predicate_search As String = searchstring

        ' Include eagerly loads each program's v_Package. The bit test keeps programs whose
        ' ProgramFlags has bit 0 set: 5 And 1 = 1 is kept, while 4 And 1 = 0 is dropped.
        Search = context.v_Program.Include("v_Package").Where(Function(p) p.ProgramFlags And 1).AsQueryable()

        If String.IsNullOrEmpty(predicate_include) = False Then
            ' Skipped when Include is null or empty; otherwise a row stays if either the program
            ' or the package description contains the text.
            Search = Search.Where(Function(s) s.Description.Contains(predicate_include) Or s.v_Package.Description.Contains(predicate_include))
        End If
        If String.IsNullOrEmpty(predicate_exclude) = False Then
            ' A row is dropped if either description contains the exclude text.
            Search = Search.Where(Function(s) Not s.Description.Contains(predicate_exclude) And Not s.v_Package.Description.Contains(predicate_exclude))
        End If

        ' Always applied: a row matches when the search text occurs in any of these fields.
        ' Because Search is the function's own name, this final assignment is the value returned.
        Search = Search.Where(Function(s) s.ProgramName.Contains(predicate_search) Or
                                            s.Description.Contains(predicate_search) Or
                                            s.Comment.Contains(predicate_search) Or
                                            s.v_Package.PackageID.Contains(predicate_search) Or
                                            s.v_Package.Name.Contains(predicate_search) Or
                                            s.v_Package.Description.Contains(predicate_search) Or
                                            s.v_Package.Manufacturer.Contains(predicate_search) Or
                                            s.v_Package.Language.Contains(predicate_search) Or
                                            s.v_Package.Version.Contains(predicate_search))

    End Function

End Class
