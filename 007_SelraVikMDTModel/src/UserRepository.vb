''' <summary>
''' Data access for the users of the front end. It follows the same construction rules as the
''' other repositories.
''' </summary>
Public Class UserRepository
    ''' <summary>
    ''' Stays Nothing when a constructor gets an empty string or no context, so every later method
    ''' then fails with NullReferenceException.
    ''' </summary>
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Public Sub New(ByVal ConnectionString As String)
        Try
            ' In Visual Basic a Nothing string compares equal to "", so Nothing also takes the
            ' warning branch.
            If ConnectionString <> "" Then
                logger.Debug("Creating new UserRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate UserRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            ' Throw alone rethrows after logging and keeps the original stack trace.
            Throw
        End Try
    End Sub

    Public Sub New(ByVal MDTContext As MDTEntities)
        If MDTContext IsNot Nothing Then
            logger.Debug("Creating new UserRepository")
            context = MDTContext
        Else
            logger.Warn("No context supplied. Cannot instantiate UserRepository.")
        End If
    End Sub

    Public Function [Get]() As IQueryable(Of User)
        logger.Debug("Get Users")
        Return context.Users
    End Function

    Public Function [Get](ByVal UserID As Integer) As User
        ' Returns Nothing when no user has that ID.
        Return context.Users.Where(Function(u) u.ID = UserID).FirstOrDefault()
    End Function

    Public Function [Get](ByVal Username As String) As User
        Return context.Users.Where(Function(u) u.Username = Username).FirstOrDefault()
    End Function

    Public Function Add(ByVal User As User) As User
        logger.Debug("Adding new user.")
        context.AddToUsers(User)
        ' Saved at once, so the returned User carries the ID the database assigned.
        context.SaveChanges()
        Return User
    End Function

    Public Function Update(ByVal User As User) As User
        ' The lookup attaches the stored user to the context; ApplyCurrentValues needs an attached
        ' entity with the same key to copy the given values onto.
        Dim ExistingUser As User = [Get](User.ID)
        context.ApplyCurrentValues("Users", User)
        context.SaveChanges()
        Return User
    End Function

    Public Function Delete(ByVal UserID As Integer) As Boolean
        Return Delete([Get](UserID))
    End Function

    Public Function Delete(ByVal Username As String) As Boolean
        Return Delete([Get](Username))
    End Function

    Private Function Delete(ByVal User As User) As Boolean
        ' A missing user gives False instead of an error, so deleting twice returns True, then
        ' False.
        If User Is Nothing Then Return False
        context.DeleteObject(User)
        context.SaveChanges()
        Return True
    End Function
End Class
