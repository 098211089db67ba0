Imports System.Diagnostics
Imports System.Collections.Generic
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Linq.Expressions
Imports System.Linq
Imports System.Data.EntityClient
Imports System.Data.Common

Public Class ApplicationRepository

    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Public Sub New(ByVal ConnectionString As String)

        Try
            If (ConnectionString <> "") Then
                logger.Debug("Creating new ApplicationRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate ApplicationRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub


    Public Sub New(ByVal MDTContext As MDTEntities)

        Try
            If (MDTContext IsNot Nothing) Then
                logger.Debug("Creating new CategoryRepository")

                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate CategoryRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub


    Public Function [Get]() As IQueryable(Of Application)

        Return context.Applications

    End Function


    Public Function [Get](ByVal ID As String) As Application

        Return (From a In context.Applications
                Where a.ApplicationID = ID).FirstOrDefault()
    End Function


    ''' <summary>
    ''' Apps is changed in place: matched entries are removed from it. An error is returned as
    ''' the message instead, and what was saved before it stays. With UpdateOnly False, an
    ''' empty Apps deletes every stored application.
    ''' </summary>
    Public Function SynchronizeApplications(ByVal Apps As List(Of Application), Optional ByVal UpdateOnly As Boolean = False) As String

        Try
            Dim Query = context.Applications

            Dim NewApps As New List(Of Application)
            For Each pa As Application In Query
                ' Linear search, so matching costs stored count times supplied count. If two
                ' supplied entries share an ApplicationID, Find and Remove take only the
                ' first. The second is then inserted as new.
                Dim ca = Apps.Find(Function(a As Application) (a.ApplicationID = pa.ApplicationID))

                If ca IsNot Nothing Then
                    ' ApplicationID is the match key and is never copied. Only these fields
                    ' are overwritten.
                    pa.enable = ca.enable
                    pa.hide = ca.hide
                    pa.Name = ca.Name
                    pa.Version = ca.Version
                    pa.Publisher = ca.Publisher
                    pa.Language = ca.Language
                    pa.WorkingDirectory = ca.WorkingDirectory
                    pa.CommandLine = ca.CommandLine

                    ' Remove current application if found for update
                    Apps.Remove(ca)
                Else
                    ' Add app to list of apps to be removed
                    If Not UpdateOnly Then NewApps.Add(pa)
                End If
            Next

            ' Add apps that were not found on the local system
            For Each na In Apps
                ' Only unmatched supplied entries are left at this point, so each one is
                ' inserted.
                context.AddToApplications(na)
            Next

            ' Save changes
            context.SaveChanges()

            ' Delete apps that were not found on the local machine
            For Each da In NewApps
                ' Check and delete potential child records in Settings_Applications if any
                Dim ChildRecords = (From a In context.Settings_Applications
                                    Where a.Applications = da.ApplicationID).ToList()
                ' Updates and inserts were saved before this loop. A failure from here on
                ' leaves them committed.
                Try
                    ' Linked Settings_Applications rows are deleted along with the
                    ' application, so both removals go out in the same save.
                    For Each s In ChildRecords
                        ' The inner Catch skips only the failing application. The rest are
                        ' still deleted and saved.
                        context.DeleteObject(s)
                    Next

                    ' Delete app
                    context.DeleteObject(da)
                Catch ex As Exception
                End Try
            Next

            ' Save changes
            context.SaveChanges()
        Catch ex As Exception
            Return "Error importing Applications: " & ex.Message
        End Try

        Return "Imported Applications"
    End Function

End Class
