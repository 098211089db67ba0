' Stores and retrieves per-identity application settings through an entity context, where each row
' is keyed by Type, ID and Sequence. Lookup overloads feed the key-based edit and delete
' overloads, which then hand off to the entity-based versions. Add assigns the next free Sequence
' within a Type and ID pair before saving. Every change is committed immediately with SaveChanges.
' Search queries the separate Applications set by substring.
Imports NLog
Imports System.Linq.Expressions

Public Class Settings_ApplicationRepository

    ''' <summary>
    ''' The single context that every query and save in this class goes through.
    ''' </summary>
    Private ReadOnly context As MDTEntities
    Private logger As Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' If creating the context throws, the exception is logged and passed on to the caller.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new Settings_ApplicationRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate Settings_ApplicationRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Shares the caller's context, so SaveChanges here also commits any other pending changes
    ''' tracked by that context. Exceptions are logged and not rethrown.
    ''' </summary>
    Public Sub New(ByVal MDTContext As MDTEntities)

        Try
            If Not MDTContext Is Nothing Then
                logger.Debug("Creating new Settings_AdministratorRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate Settings_AdministratorRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try

    End Sub


    ''' <summary>
    ''' Returns an unexecuted query that the caller can filter further before it runs.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of Settings_Application)
        Return context.Settings_Applications

    End Function


    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer) As IQueryable(Of Settings_Application)
        Return context.Settings_Applications.Where(Function(s) s.Type = IdentityType And s.ID = IdentityID)
    End Function


    ''' <summary>
    ''' Type, ID and Sequence together pick out one row. FirstOrDefault gives Nothing when none
    ''' matches.
    ''' </summary>
    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Settings_Application
        Return context.Settings_Applications.Where(Function(s) s.Type = IdentityType And s.ID = IdentityID And s.Sequence = Sequence).FirstOrDefault
    End Function


    ''' <summary>
    ''' Any Sequence already set on the argument is overwritten. Returns Nothing when given Nothing.
    ''' </summary>
    Public Function Add(ByVal Settings_ApplicationToAdd As Settings_Application) As Settings_Application
        If Not Settings_ApplicationToAdd Is Nothing Then
            Dim Sequence As Integer

            ' Checked first because Max over an empty set of non-nullable Integer values throws.
            ' Example: existing Sequences 1, 2 and 4 give 4 + 1 = 5, while no rows leave Sequence
            ' at 0 and give 1.
            If context.Settings_Applications.Where(Function(s) s.Type = Settings_ApplicationToAdd.Type And s.ID = Settings_ApplicationToAdd.ID).Count > 0 Then
                Sequence = context.Settings_Applications.Where(Function(s) s.Type = Settings_ApplicationToAdd.Type And s.ID = Settings_ApplicationToAdd.ID).Max(Function(s) s.Sequence)
            End If

            Settings_ApplicationToAdd.Sequence = Sequence + 1
            context.AddToSettings_Applications(Settings_ApplicationToAdd)
            context.SaveChanges()
            Return Settings_ApplicationToAdd
        End If
    End Function


    ''' <summary>
    ''' Delegates to the entity overload so the Sequence is assigned there. Returns Nothing when
    ''' IdentityID is not positive.
    ''' </summary>
    Public Function Add(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Application As String) As Settings_Application
        If IdentityType <> "" AndAlso IdentityID > 0 Then
            Dim Settings_ApplicationToAdd As New Settings_Application
            Settings_ApplicationToAdd.Type = IdentityType
            Settings_ApplicationToAdd.ID = IdentityID
            Settings_ApplicationToAdd.Applications = Application
            Return Add(Settings_ApplicationToAdd)
        End If
    End Function


    Public Function Edit(ByVal Settings_ApplicationToEdit As Settings_Application) As Settings_Application
        If Not Settings_ApplicationToEdit Is Nothing Then
            ' Copies the argument's values onto the entity with the same key that this context
            ' already tracks. Throws if no such entity is attached.
            context.ApplyCurrentValues("Settings_Applications", Settings_ApplicationToEdit)
            context.SaveChanges()
            Return Settings_ApplicationToEdit
        End If
    End Function


    Public Function Edit(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Application As String) As Settings_Application
        ' Loads a tracked entity, so the changed Applications value is detected and saved without
        ' ApplyCurrentValues. Returns Nothing when no row matches.
        Dim Settings_ApplicationToEdit = [Get](IdentityType, IdentityID, Sequence)
        If Not Settings_ApplicationToEdit Is Nothing Then
            Settings_ApplicationToEdit.Applications = Application
            context.SaveChanges()
        End If
        Return Settings_ApplicationToEdit
    End Function


    Public Function Delete(ByVal Settings_ApplicationToDelete As Settings_Application) As Boolean
        If Not Settings_ApplicationToDelete Is Nothing Then
            Try
                ' The entity must belong to this context. If the delete or the save fails, the
                ' exception is discarded and False is returned.
                context.DeleteObject(Settings_ApplicationToDelete)
                context.SaveChanges()
            Catch ex As Exception
                Return False
            End Try
            ' True is returned only when the save succeeded.
            Return True
        End If
    End Function

    Public Function Delete(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Boolean
        ' Returns False, the Boolean default, when IdentityID or Sequence is not positive or when
        ' no row matches.
        If IdentityType <> "" AndAlso IdentityID > 0 AndAlso Sequence > 0 Then
            Dim Settings_ApplicationToDelete = [Get](IdentityType, IdentityID, Sequence)
            If Not Settings_ApplicationToDelete Is Nothing Then
                Return Delete(Settings_ApplicationToDelete)
            End If
        End If
    End Function

    Public Function Search(Optional ByVal SearchString As String = "") As IQueryable(Of Application)
        ' A row matches when any of the five text columns contains SearchString. The query runs
        ' only when enumerated.
        Return context.Applications.Where(Function(a) a.Name.Contains(SearchString) _
            Or a.ShortName.Contains(SearchString) _
            Or a.Version.Contains(SearchString) _
            Or a.Publisher.Contains(SearchString) _
            Or a.Language.Contains(SearchString))
    End Function


End Class
