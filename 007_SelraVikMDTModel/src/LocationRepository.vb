' Wraps an MDTEntities context to read, add, update and delete LocationIdentity records, and logs
' steps through NLog. Add tracks and saves the caller's own object. Update copies the caller's
' values onto the stored entity with the same key. Delete's Boolean reports whether a matching row
' was found. Each write calls SaveChanges at once.
Imports NLog

Public Class LocationRepository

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
                logger.Debug("Creating new LocationRepositry")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate LocationRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's context as is. Exceptions are logged at debug level and not rethrown,
    ''' unlike the string overload.
    ''' </summary>
    Public Sub New(MDTContext As MDTEntities)
        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new LocationRepositry")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate LocationRepositry.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub


#End Region

#Region "Location Methods"

    ''' <summary>
    ''' Returns an unexecuted query that callers can filter further before it reaches the database.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of LocationIdentity)
        logger.Debug("Get Locations")
        Return context.LocationIdentities
    End Function

    Public Function [Get](LocationID As Integer) As LocationIdentity
        logger.Debug("Get Location Identity for ID {0}", LocationID)
        Return (From l In context.LocationIdentities
                Where l.ID = LocationID).FirstOrDefault

    End Function

    ''' <summary>
    ''' The caller's object itself becomes tracked by this context and is returned. An object
    ''' already tracked by another context makes the add throw.
    ''' </summary>
    Public Function Add(Location As LocationIdentity) As LocationIdentity
        logger.Debug("Adding new Location.")
        context.AddToLocationIdentities(Location)
        context.SaveChanges()

        Return Location
    End Function


    Public Function Update(Location As LocationIdentity) As LocationIdentity
        Dim result As LocationIdentity

        Try
            ' This query loads the stored entity into the context. ApplyCurrentValues needs a
            ' tracked object with the same key in the "LocationIdentities" set so it can copy the
            ' caller's scalar values onto it.
            Dim existing = (From l In context.LocationIdentities
                        Where l.ID = Location.ID).FirstOrDefault

            ' If no entity with that key is tracked, this throws, and the catch logs and rethrows.
            context.ApplyCurrentValues("LocationIdentities", Location)
            context.SaveChanges()

            ' The returned object is the caller's untracked instance, not the tracked entity that
            ' was saved.
            result = Location

        Catch ex As Exception
            ' Failures go to the trace output and are rethrown to the caller.
            System.Diagnostics.Trace.WriteLine(ex.Message + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, ""))
            Throw
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Returns True only when a row with that ID was found and deleted. An unknown ID returns False
    ''' and changes nothing.
    ''' </summary>
    Public Function Delete(LocationID As Integer) As Boolean
        Dim result As Boolean = False
        Dim curId As LocationIdentity
        curId = (From l In context.LocationIdentities
                Where l.ID = LocationID).FirstOrDefault()

        If curId IsNot Nothing Then
            context.DeleteObject(curId)
            context.SaveChanges()
            result = True
        End If

        Return result
    End Function


#End Region
End Class
