Namespace Areas.Admin
    Public Class UserService

        Private _UserRepository As Model.UserRepository

        Public Sub New()

            Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)

            Dim context As New Model.MDTEntities(ConnectionString)
            _UserRepository = New Model.UserRepository(context)

        End Sub

        Public Sub New(UserRepository As Model.UserRepository)
            _UserRepository = UserRepository
        End Sub

        Public Function GetUsers(Optional SearchString As String = "") As IQueryable(Of UserListModel)
            Dim users = _UserRepository.Get

            ' An empty SearchString, the default, applies no filter. Otherwise a user matches when
            ' the text appears anywhere in the username, last name or first name. The query stays
            ' unexecuted until the caller enumerates it.
            If Not String.IsNullOrEmpty(SearchString) Then
                users = users.Where(Function(u) u.Username.Contains(SearchString) Or u.Lastname.Contains(SearchString) Or u.Firstname.Contains(SearchString))
            End If

            ' A null IsAdmin is reported as False in the list model.
            Return users.Select(Function(a) New UserListModel With
                                    {.ID = a.ID,
                                    .Lastname = a.Lastname,
                                    .Firstname = a.Firstname,
                                    .Username = a.Username,
                                    .IsAdmin = If(a.IsAdmin, False)})
        End Function

        Public Function GetUser(UserID As Integer) As UserDetailsModel
            ' The user must exist, because the result of Get is dereferenced without a check.
            Dim entity As Model.User = _UserRepository.Get(UserID)

            Dim user As New UserDetailsModel
            user.ID = entity.ID
            user.Username = entity.Username
            user.Firstname = entity.Firstname
            user.Lastname = entity.Lastname
            user.IsAdmin = If(entity.IsAdmin, False)

            Return user
        End Function

        Public Function GetUser(Username As String) As IQueryable(Of UserListModel)
            ' This overload looks up by username under the same must-exist assumption. It wraps
            ' the single result in a one-element IQueryable so callers get the same shape as
            ' GetUsers.
            Dim entity As Model.User = _UserRepository.Get(Username)

            Dim user As New UserListModel
            user.ID = entity.ID
            user.Username = entity.Username
            user.Firstname = entity.Firstname
            user.Lastname = entity.Lastname
            user.IsAdmin = If(entity.IsAdmin, False)

            Return New UserListModel() {user}.AsQueryable()
        End Function

        Public Function AddUser(NewUser As UserDetailsModel)
            If NewUser IsNot Nothing Then

                Dim entity As New Model.User
                entity.Username = NewUser.Username
                entity.Firstname = NewUser.Firstname
                entity.Lastname = NewUser.Lastname
                entity.IsAdmin = NewUser.IsAdmin

                ' After Add, the entity's values are copied back, which is how the caller's model
                ' receives the ID assigned to the new user. A Nothing argument is returned as
                ' Nothing.
                entity = _UserRepository.Add(entity)

                'Update ID fields
                NewUser.ID = entity.ID
                NewUser.Username = entity.Username
                NewUser.Firstname = entity.Firstname
                NewUser.Lastname = entity.Lastname
                NewUser.IsAdmin = If(entity.IsAdmin, False)
            End If
            Return NewUser
        End Function

        Public Function UpdateUser(User As UserDetailsModel) As UserDetailsModel
            If User IsNot Nothing Then
                ' The user is matched by ID. If no user matches, the model is returned as passed
                ' in and nothing is written. The ID itself is never overwritten.
                Dim entity As Model.User = _UserRepository.Get(User.ID)

                If entity IsNot Nothing Then
                    entity.Username = User.Username
                    entity.Firstname = User.Firstname
                    entity.Lastname = User.Lastname
                    entity.IsAdmin = User.IsAdmin

                    entity = _UserRepository.Update(entity)

                    'Update model fields
                    User.Username = entity.Username
                    User.Firstname = entity.Firstname
                    User.Lastname = entity.Lastname
                    User.IsAdmin = If(entity.IsAdmin, False)
                End If
            End If
            Return User
        End Function


        Public Sub DeleteUser(Username As String)
            ' Username and ID deletes are passed straight to the repository, with no checks here.
            _UserRepository.Delete(Username)
        End Sub

        Public Sub DeleteUser(UserID As Integer)
            _UserRepository.Delete(UserID)
        End Sub


    End Class
End Namespace
