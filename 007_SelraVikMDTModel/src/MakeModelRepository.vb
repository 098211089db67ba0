' Wraps an MDTEntities context to read, add, update and delete MakeModelIdentity records, and logs
' steps through NLog. Add tracks and saves the caller's own object. Update copies the caller's
' values onto the stored entity with the same key. Delete's Boolean tells whether a matching row
' existed. Each write calls SaveChanges immediately.
Imports NLog

Public Class MakeModelRepository

#Region "Internals"

    Private ReadOnly context As MDTEntities
    Private logger As Logger = NLog.LogManager.GetCurrentClassLogger()

#End Region

#Region "Constructor"

    ''' <summary>
    ''' An empty string leaves context as Nothing. Errors while building the context are logged and
    ''' rethrown.
    ''' </summary>
    Public Sub New(ConnectionString As String)
        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new MakeModelRepositry")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate MakeModelRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Takes the caller's context as is. Exceptions are logged at debug level and swallowed, unlike
    ''' the string overload, which rethrows.
    ''' </summary>
    Public Sub New(MDTContext As MDTEntities)
        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new MakeModelRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate MakeModelRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub


#End Region

#Region "MakeModel Methods"

    ''' <summary>
    ''' Returns an unexecuted query, so filtering and paging happen in the database when callers
    ''' enumerate it.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of MakeModelIdentity)
        logger.Debug("Get MakeModels")
        Return context.MakeModelIdentities
    End Function

    Public Function [Get](MakeModelID As Integer) As MakeModelIdentity
        logger.Debug("Get MakeModel Identity for ID {0}", MakeModelID)
        Return (From r In context.MakeModelIdentities
                Where r.ID = MakeModelID).FirstOrDefault
    End Function

    ''' <summary>
    ''' The passed object itself is attached, saved and returned. An object already tracked by
    ''' another context makes the add throw.
    ''' </summary>
    Public Function Add(MakeModel As MakeModelIdentity) As MakeModelIdentity
        logger.Debug("Adding new MakeModel.")
        context.AddToMakeModelIdentities(MakeModel)
        context.SaveChanges()

        Return MakeModel
    End Function


    Public Function Update(MakeModel As MakeModelIdentity) As MakeModelIdentity
        Dim result As MakeModelIdentity

        Try

            ' Loading the stored entity here lets ApplyCurrentValues find a tracked object with
            ' the same key in the "MakeModelIdentities" set and copy the caller's scalar values
            ' onto it.
            Dim existing = (From r In context.MakeModelIdentities
                            Where r.ID = MakeModel.ID).FirstOrDefault

            ' Throws when no entity with that key is tracked, and the catch then writes the
            ' message and rethrows.
            context.ApplyCurrentValues("MakeModelIdentities", MakeModel)
            context.SaveChanges()

            ' Returns the caller's untracked instance rather than the tracked entity.
            result = MakeModel

        Catch ex As Exception
            ' Failures go to the trace output and are rethrown to the caller.
            System.Diagnostics.Trace.WriteLine(ex.Message + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""))
            Throw
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Returns True only when a matching row was deleted. An unknown ID gives False with no change.
    ''' </summary>
    Public Function Delete(MakeModelID As Integer) As Boolean
        Dim result As Boolean = False
        Dim curId As MakeModelIdentity

        curId = (From r In context.MakeModelIdentities
                Where r.ID = MakeModelID).FirstOrDefault()

        If curId IsNot Nothing Then
            context.DeleteObject(curId)
            context.SaveChanges()
            result = True
        End If

        Return result
    End Function

#End Region
End Class
