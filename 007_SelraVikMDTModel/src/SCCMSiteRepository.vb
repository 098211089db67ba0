Imports System.Data.Objects.DataClasses
Imports System.Linq
Imports System.Linq.Expressions

''' <summary>
''' Data access for SCCMSite rows through one MDTEntities context. Every write calls SaveChanges,
''' which also commits any other pending changes on that context.
''' </summary>
Public Class SCCMSiteRepository

    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Creates a new SCCMSiteRepository
    ''' </summary>
    ''' <param name="ConnectionString">The MDTDBConnectionString</param>
    ''' <remarks>Logs a warning if the connectionstring is empty</remarks>
    Public Sub New(ByVal ConnectionString As String)
        Try
            ' In Visual Basic, Nothing compares equal to "", so a missing string also takes the
            ' warning branch and leaves context unset.
            If (ConnectionString <> "") Then
                logger.Debug("Creating new SCCMSiteRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate SCCMSiteRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new SCCMSiteRepository using an existing MDTEntities context
    ''' </summary>
    ''' <param name="MDTContext">The MDTEntities context to use</param>
    Public Sub New(ByVal MDTContext As MDTEntities)
        Try
            If (MDTContext IsNot Nothing) Then
                logger.Debug("Creating new SCCMSiteRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate SCCMSiteRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns all SCCMSites 
    ''' </summary>    
    ''' <returns>An IQueryable of type SCCMSite</returns>
    Public Function [Get]() As IQueryable(Of SCCMSite)
        logger.Debug("Get SCCM Sites")
        ' The query is not run here; it executes against this context each time it is enumerated.
        Return context.SCCMSites
    End Function


    ''' <summary>
    ''' Gets a SCCMSite by SiteCode
    ''' </summary>
    ''' <param name="SiteCode">The SiteCode of the SCCMSite to return</param>
    ''' <returns>The specified SCCMSite or Nothing when no SCCMSite could be found</returns>
    Public Function [Get](ByVal SiteCode As String) As SCCMSite
        logger.Debug("Get SCCM Site for Sitecode {0}", SiteCode)
        Return (From s In context.SCCMSites
                Where s.SiteCode = SiteCode).FirstOrDefault
    End Function

    ''' <summary>
    ''' Adds a new SCCMSite to the database.
    ''' </summary>
    ''' <param name="SCCMSite">The SCCMSite to add</param>
    ''' <returns>Returns the added SCCMSite</returns>
    Public Function Add(ByVal SCCMSite As SCCMSite) As SCCMSite
        logger.Debug("Adding new SCCM Site.")
        SCCMSite.Updated = Now

        ' The Username checks come after the null checks, so an empty Username forces
        ' IntegratedSecurity to True even when the caller set False. For example, Username "" with
        ' IntegratedSecurity False is stored as True.
        If (IsNothing(SCCMSite.IntegratedSecurity)) Then SCCMSite.IntegratedSecurity = True
        If (IsNothing(SCCMSite.DBIntegratedSecurity)) Then SCCMSite.DBIntegratedSecurity = True
        If (String.IsNullOrEmpty(SCCMSite.Username)) Then SCCMSite.IntegratedSecurity = True
        If (String.IsNullOrEmpty(SCCMSite.DBUsername)) Then SCCMSite.DBIntegratedSecurity = True
        If (IsNothing(SCCMSite.Default)) Then SCCMSite.Default = False

        context.AddToSCCMSites(SCCMSite)
        context.SaveChanges()
        Return SCCMSite
    End Function

    ''' <summary>
    ''' Updates a SCCMSite within the database.
    ''' </summary>
    ''' <param name="SCCMSite">The SCCMSite to update</param>
    ''' <returns>Returns the updated SCCMSite or Nothing when an error occured</returns>
    Public Function Update(ByVal SCCMSite As SCCMSite) As SCCMSite
        Try
            ' This lookup loads the stored row into the context. ApplyCurrentValues copies onto an
            ' attached entity with the same key and throws when none is attached.
            Dim ExistingSCCMSite = (From s In context.SCCMSites
                                Where s.SiteCode = SCCMSite.SiteCode).FirstOrDefault

            SCCMSite.Updated = Now
            If (IsNothing(SCCMSite.IntegratedSecurity)) Then SCCMSite.IntegratedSecurity = True
            If (IsNothing(SCCMSite.DBIntegratedSecurity)) Then SCCMSite.DBIntegratedSecurity = True
            If (IsNothing(SCCMSite.Default)) Then SCCMSite.Default = False
            If (String.IsNullOrEmpty(SCCMSite.Username)) Then SCCMSite.IntegratedSecurity = True
            If (String.IsNullOrEmpty(SCCMSite.DBUsername)) Then SCCMSite.DBIntegratedSecurity = True

            context.ApplyCurrentValues("SCCMSites", SCCMSite)

            context.SaveChanges()

            Return SCCMSite

        Catch ex As Exception
            ' Any exception goes to Trace rather than the NLog logger, and is then passed on to
            ' the caller.
            Trace.WriteLine(String.Concat(ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, "")))
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes the specified SCCMSite
    ''' </summary>
    ''' <param name="SiteCode">The SiteCode of the SCCMSite to delete</param>
    ''' <returns>Returns True if the SCCMSite was successfully deleted, False otherwise</returns>
    Public Function Delete(ByVal SiteCode As String) As Boolean
        Dim retVal As Boolean = False
        Dim SCCMSiteToDelete = (From s In context.SCCMSites
                             Where s.SiteCode = SiteCode).FirstOrDefault

        ' An unknown SiteCode returns False without saving. Exceptions from SaveChanges are not
        ' caught here and reach the caller.
        If (SCCMSiteToDelete IsNot Nothing) Then
            context.DeleteObject(SCCMSiteToDelete)
            context.SaveChanges()
            retVal = True
        End If

        Return retVal
    End Function

End Class
