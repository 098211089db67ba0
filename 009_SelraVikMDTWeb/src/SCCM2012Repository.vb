' Builds Entity Framework queries over SCCM 2012 application assignments, matching free text and
' optionally narrowing by collection. The constructors set the shared SCCM2012Entities context
' that Search reads. The returned query is deferred and runs only when enumerated.
Imports System
Imports System.Linq
Imports System.Data
Imports System.Data.Entity
Imports System.Data.Objects.SqlClient


Public Class SCCM2012Repository
    Private ReadOnly context As SCCM2012Entities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' An empty string leaves context unset, so Search can't run on it. Errors are logged and
    ''' rethrown.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new SCCM2012Repository")

                context = New SCCM2012Entities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate SCCM2012Repository.")
            End If

        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    Public Sub New(ByVal MDTContext As SCCM2012Entities)
        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new SCCM2012Repository")

                context = MDTContext
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate SCCM2012Repository.")
            End If

        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub

    Public Function Search(searchstring As String, CollectionID As String, CollectionName As String) As IQueryable(Of v_ApplicationAssignment)
        Dim predicate_collectionid As String = CollectionID
        Dim predicate_collection As String = CollectionName
        Dim predicate_search As String = searchstring

        ' This text filter always applies, so every result contains the search text in at least
        ' one of these three fields.
        Search = context.v_ApplicationAssignments.Where(Function(a) a.Assignmentname.Contains(predicate_search) Or
            a.ApplicationName.Contains(predicate_search) Or
            a.Description.Contains(predicate_search)).AsQueryable()

        If String.IsNullOrEmpty(predicate_collectionid) = False Then
            ' Exact equality, unlike the substring match above. A null or empty CollectionID skips
            ' it, so ("", "") searches every collection.
            Search = Search.Where(Function(a) a.CollectionID = predicate_collectionid)
        End If

        If String.IsNullOrEmpty(predicate_collection) = False Then
            ' When both are given, this combines with the ID filter as AND. The result returns
            ' through the function's own name.
            Search = Search.Where(Function(a) a.CollectionName = predicate_collection)
        End If

    End Function

End Class
