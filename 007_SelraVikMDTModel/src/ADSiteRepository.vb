' Reads and writes ADSite rows through an MDTEntities context, matching sites by SiteName. Either
' constructor sets the context that every later method uses. Add, Update and Delete each call
' SaveChanges before returning, so each change is stored on its own.
Imports System.Diagnostics
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Linq.Expressions
Imports System.Linq
Imports System.Data.EntityClient
Imports System.Data.Common

Public Class ADSiteRepository

    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Public Sub New(ByVal ConnectionString As String)

        Try
            ' VB string comparison treats Nothing as equal to an empty string, so a missing string
            ' also takes the warning branch and leaves context unset.
            If (ConnectionString <> "") Then
                logger.Debug("Creating new ADSiteRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate ADSiteRepository.")
            End If
        Catch ex As Exception
            logger.ErrorException("Unhandled exception", ex)
            Throw
        End Try
    End Sub


    Public Sub New(ByVal MDTContext As MDTEntities)

        Try
            If (MDTContext IsNot Nothing) Then
                logger.Debug("Creating new ADSiteRepository")

                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate ADSiteRepository.")
            End If
        Catch ex As Exception
            ' Unlike the string constructor, this handler logs at debug level and does not
            ' rethrow.
            logger.DebugException("Unhandled exception", ex)
        End Try

    End Sub


    Public Function [Get]() As IQueryable(Of ADSite)
        logger.Debug("Get AD sites")
        Return context.ADSites
    End Function


    Public Function [Get](ByVal SiteName As String) As ADSite
        logger.Debug("Get AD Site {0}", SiteName)

        ' Returns Nothing when no site has that name.
        Return context.ADSites.FirstOrDefault(Function(s) s.SiteName = SiteName)
    End Function


    Public Function Add(ByVal ADSite As ADSite) As ADSite

        logger.Debug("Adding new AD Site.")

        context.AddToADSites(ADSite)
        ' The caller gets back the same instance it passed in, now attached to the context.
        context.SaveChanges()

        Return (ADSite)
    End Function


    Public Function Update(ByVal ADSite As ADSite) As ADSite

        Try

            ' Loads the stored site into the context. ApplyCurrentValues copies values only
            ' onto an entity the context already tracks with the same key. Without a tracked
            ' entity it throws, and the exception reaches the caller.
            Dim ADSiteOrg = context.ADSites. _
                FirstOrDefault(Function(s) s.SiteName = ADSite.SiteName)

            context.ApplyCurrentValues(Of ADSite)("ADSites", ADSite)
            context.SaveChanges()

            Return (ADSite)

        Catch ex As Exception
            ' Writes the message and the full inner exception text to trace listeners, then
            ' rethrows so the caller still sees the failure.
            System.Diagnostics.Trace.WriteLine(ex.Message + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""))
            Throw
        End Try

        Return Nothing
    End Function


    Public Function Delete(ByVal SiteName As String) As Boolean

        Dim result As Boolean = False

        Dim ADSite = context.ADSites. _
            FirstOrDefault(Function(s) s.SiteName = SiteName)

        ' Returns False without saving when no site has that name, and True only after the delete
        ' is saved.
        If ADSite IsNot Nothing Then
            context.DeleteObject(ADSite)
            context.SaveChanges()
            result = True
        End If

        Return result
    End Function


End Class
