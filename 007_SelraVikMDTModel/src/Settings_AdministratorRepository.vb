Imports System.Data.Objects.DataClasses
Imports System.Linq
Imports System.Linq.Expressions

''' <summary>
''' Data access for Settings_Administrator rows, addressed by Type, ID and Sequence. Sequence
''' numbers the entries of one Type and ID, starting at 1.
''' </summary>
Public Class Settings_AdministratorRepository

    Private ReadOnly context As MDTEntities


    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' Creates a new Settings_AdministratorRepository
    ''' </summary>
    ''' <param name="ConnectionString">The MDTDBConnectionString</param>
    ''' <remarks>Logs a warning if the connectionstring is empty</remarks>
    Public Sub New(ByVal ConnectionString As String)
        Try
            If (ConnectionString <> "") Then
                logger.Debug("Creating new Settings_AdministratorRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate Settings_AdministratorRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new Settings_AdministratorRepository using an existing MDTEntities context
    ''' </summary>
    ''' <param name="MDTContext">The MDTEntities context to use</param>
    Public Sub New(ByVal MDTContext As MDTEntities)
        Try
            If (MDTContext IsNot Nothing) Then
                logger.Debug("Creating new Settings_AdministratorRepository")
                ' The context is shared with the caller, so SaveChanges here also commits the
                ' caller's pending changes.
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate Settings_AdministratorRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Returns all Settings_Administrators 
    ''' </summary>    
    ''' <returns>An IQueryable of type Settings_Administrator</returns>
    Public Function [Get]() As IQueryable(Of Settings_Administrator)
        ' Returns an unexecuted query, so filters the caller adds are translated into the database
        ' query.
        Return context.Settings_Administrators
    End Function

    ''' <summary>
    ''' Returns all Settings_Administrators of the specified IdentityType
    ''' </summary>
    ''' <param name="IdentityType">The IdentityType for which to return the Settings_Administrator information</param>
    ''' <returns>An IQueryable of type Settings_Administrator</returns>
    Public Function [Get](ByVal IdentityType As Char) As IQueryable(Of Settings_Administrator)
        Return From s In context.Settings_Administrators
                Where s.Type = IdentityType
    End Function

    ''' <summary>
    ''' Returns all Settings_Administrators of the specified IdentityType and ID
    ''' </summary>
    ''' <param name="IdentityType">The IdentityType for which to return the Settings_Administrator information</param>
    ''' <param name="IdentityID">The IdentityID  for which to return the Settings_Administrator information</param>
    ''' <returns>An IQueryable of type Settings_Administrator</returns>
    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer) As IQueryable(Of Settings_Administrator)
        Return From s In context.Settings_Administrators
                Where s.Type = IdentityType _
                And s.ID = IdentityID

    End Function

    ''' <summary>
    ''' Returns the Settings_Administrator of the specified IdentityType, ID and Sequence
    ''' </summary>
    ''' <param name="IdentityType">The IdentityType for which to return the Settings_Administrator information</param>
    ''' <param name="IdentityID">The IdentityID  for which to return the Settings_Administrator information</param>
    ''' <param name="Sequence">The Sequence for which to return the Settings_Administrator information</param>
    ''' <returns>The specified Settings_Administrator or Nothing when none could be found</returns>
    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Settings_Administrator
        ' Returns Nothing when no row matches all three values.
        Return (From s In context.Settings_Administrators
                Where s.Type = IdentityType _
                And s.ID = IdentityID _
                And s.Sequence = Sequence).FirstOrDefault

    End Function

    ''' <summary>
    ''' Adds a new Settings_Administrator to the database.
    ''' </summary>
    ''' <param name="Settings_AdministratorToAdd">The Settings_Administrator to add</param>
    ''' <returns>Returns the added Settings_Administrator or Nothing when no Settings_Administrator was supplied</returns>
    Public Function Add(ByVal Settings_AdministratorToAdd As Settings_Administrator) As Settings_Administrator
        Dim Settings_Administrators As IQueryable(Of Settings_Administrator)
        Dim Seq As Integer

        ' A Nothing argument skips everything and returns Nothing.
        If (Settings_AdministratorToAdd IsNot Nothing) Then
            Settings_Administrators = (From s In context.Settings_Administrators
                                      Where s.Type = Settings_AdministratorToAdd.Type _
                                      And s.ID = Settings_AdministratorToAdd.ID)
            ' The Count check is needed because Max over no rows cannot produce an Integer and
            ' throws. With no rows, Seq stays 0 and the new entry gets Sequence 1.
            If (Settings_Administrators.Count > 0) Then
                Seq = (From s In context.Settings_Administrators
                       Where s.Type = Settings_AdministratorToAdd.Type _
                       And s.ID = Settings_AdministratorToAdd.ID).Max(Function(s) s.Sequence)
            End If
            ' The new Sequence is one past the highest existing one, so gaps left by deletes are
            ' not reused. For example, existing 1, 2 and 5 give 6.
            Settings_AdministratorToAdd.Sequence = Seq + 1
            context.AddToSettings_Administrators(Settings_AdministratorToAdd)
            context.SaveChanges()
            Return Settings_AdministratorToAdd
        End If
    End Function

    ''' <summary>
    ''' Adds a new Settings_Administrator to the database without requiring an existing Settings_Administrator instance
    ''' </summary>
    ''' <param name="IdentityType">The IdentityType of the new Settings_Administrator</param>
    ''' <param name="IdentityID">The IdentityID of the new Settings_Administrator</param>
    ''' <param name="Administrator">The actual text of the Administrator </param>
    ''' <returns>Returns the added Settings_Administrator or Nothing when the IdentityType or IdentityID is invalid</returns>
    Public Function Add(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Administrator As String) As Settings_Administrator
        ' Only a positive IdentityID is accepted; otherwise nothing is added and Nothing is
        ' returned.
        If (IdentityType <> "" AndAlso IdentityID > 0) Then
            Dim Settings_AdministratorToAdd As New Settings_Administrator
            Settings_AdministratorToAdd.Type = IdentityType
            Settings_AdministratorToAdd.ID = IdentityID
            Settings_AdministratorToAdd.Administrators = Administrator
            ' Sequence is left unset here because the other Add overload always assigns it.
            Return Add(Settings_AdministratorToAdd)
        End If
    End Function



    ''' <summary>
    ''' Updates a Settings_Administrator within the database.
    ''' </summary>
    ''' <param name="Settings_AdministratorToEdit">The Settings_Administrator to update</param>
    ''' <returns>Returns the updated Settings_Administrator or Nothing when no Settings_Administrator was supplied</returns>
    Public Function Edit(ByVal Settings_AdministratorToEdit As Settings_Administrator) As Settings_Administrator
        If (Settings_AdministratorToEdit IsNot Nothing) Then
            ' Copies the scalar values onto the entity with the same key already attached to this
            ' context, and throws when none is attached. A Nothing argument returns Nothing.
            context.ApplyCurrentValues("Settings_Administrators", Settings_AdministratorToEdit)
            context.SaveChanges()

            Return Settings_AdministratorToEdit
        End If
    End Function

    ''' <summary>
    ''' Updates a Settings_Administrator within the database.
    ''' </summary>
    ''' <param name="IdentityType">The IdentityType of the Settings_Administrator to update</param>
    ''' <param name="IdentityID">The ID of the Settings_Administrator to update</param>
    ''' <param name="Sequence">The Sequence of the Settings_Administrator to update</param>
    ''' <param name="Administrator">The actual Administrator content</param>
    ''' <returns>Returns the updated Settings_Administrator or Nothing when it could not be found</returns>
    Public Function Edit(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Administrator As String) As Settings_Administrator
        Dim Settings_AdministratorToEdit As Settings_Administrator

        ' The row comes back tracked by this context, so the assignment below is saved without
        ' ApplyCurrentValues. When no row matches, nothing is saved and Nothing is returned.
        Settings_AdministratorToEdit = [Get](IdentityType, IdentityID, Sequence)

        If (Settings_AdministratorToEdit IsNot Nothing) Then
            Settings_AdministratorToEdit.Administrators = Administrator
            context.SaveChanges()
        End If

        Return Settings_AdministratorToEdit

    End Function

    ''' <summary>
    ''' Deletes the specified Settings_Administrator
    ''' </summary>
    ''' <param name="Settings_AdministratorToDelete">The Settings_Administrator to delete</param>
    ''' <returns>Returns True if a Settings_Administrator was supplied and deleted, False otherwise</returns>
    Public Function Delete(ByVal Settings_AdministratorToDelete As Settings_Administrator) As Boolean
        ' A Nothing argument returns False.
        If (Settings_AdministratorToDelete IsNot Nothing) Then
            ' Exceptions from DeleteObject or SaveChanges are logged and False is returned.
            Try
                context.DeleteObject(Settings_AdministratorToDelete)
                context.SaveChanges()
            Catch ex As Exception
                logger.DebugException("Unhandled exception", ex)
                Return False
            End Try
            Return True
        End If
    End Function

    ''' <summary>
    ''' Deletes the specified Settings_Administrator
    ''' </summary>
    ''' <param name="IdentityType">The IdentityType of the Settings_Administrator to delete</param>
    ''' <param name="IdentityID">The ID of the Settings_Administrator to delete</param>
    ''' <param name="Sequence">The Sequence of the Settings_Administrator to delete</param>
    ''' <returns>Returns True if the Settings_Administrator was found and deleted, False otherwise</returns>
    Public Function Delete(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Boolean
        Dim Settings_AdministratorToDelete As Settings_Administrator

        ' Sequence numbers start at 1, so a zero or negative ID or Sequence returns False without
        ' querying.
        If (IdentityType <> "" AndAlso IdentityID > 0 AndAlso Sequence > 0) Then
            Settings_AdministratorToDelete = [Get](IdentityType, IdentityID, Sequence)
            ' A missing row also returns False.
            If (Settings_AdministratorToDelete IsNot Nothing) Then Return Delete(Settings_AdministratorToDelete)
        End If

    End Function

End Class
