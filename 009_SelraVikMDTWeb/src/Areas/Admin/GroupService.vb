' Backs the admin screens for groups. It searches and edits groups and attaches categories to them
' in a set sequence. With the parameterless constructor, both repositories share one context.
' GetGroup pairs a group with the categories that the category repository reports as available for
' it.
Imports SelraVik.MDT.Model
Imports System.Web.Mvc

Namespace Areas.Admin
    Public Class GroupService
        Private _GroupRepository As GroupRepository
        Private _CategoryRepository As CategoryRepository


        Sub New()
            'Init repositories
            Dim connString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
            Dim entities As MDTEntities = New MDTEntities(connString)
            _GroupRepository = New GroupRepository(entities)
            _CategoryRepository = New CategoryRepository(entities)
        End Sub

        Sub New(ByVal GroupRepository As GroupRepository, ByVal CategoryRepository As CategoryRepository)
            _GroupRepository = GroupRepository
            _CategoryRepository = CategoryRepository
        End Sub

        Public Function GetGroups(Optional ByVal SearchString As String = "") As IQueryable(Of GroupListModel)
            Dim groups = _GroupRepository.Get()
            ' An empty or Nothing search returns every group. Otherwise a group matches when the
            ' text occurs in its name or in its description.
            If Not String.IsNullOrEmpty(SearchString) Then
                groups = groups.Where(Function(s) s.Name.Contains(SearchString) Or s.Description.Contains(SearchString))
            End If
            ' The projection keeps ID, name and description, and no ordering is applied.
            Return From a In groups _
                Select New GroupListModel With {.ID = a.ID, .Name = a.Name, .Description = a.Description}
        End Function

        Public Function GetGroup(ByVal GroupID As Integer) As GroupFormModel
            Dim setting As GroupFormModel = New GroupFormModel()

            setting.Group = _GroupRepository.Get(GroupID)
            setting.Categories = _CategoryRepository.GetAvailable(GroupID)
            Return setting
        End Function

        Public Function Add(ByVal Name As String, ByVal Description As String) As Group
            ' A Nothing or empty name returns Nothing and adds no group.
            If Name <> "" Then
                Return _GroupRepository.Add(Name, Description)
            End If
            Return Nothing
        End Function

        Public Sub DeleteGroup(ByVal GroupID As Integer)
            ' The ID goes to the repository unchecked.
            _GroupRepository.Delete(GroupID)
        End Sub

        Public Sub RemoveCategory(ByVal GroupID As Integer, ByVal CategoryID As Integer)
            ' A non-positive ID on either side makes this a no-op.
            If GroupID > 0 AndAlso CategoryID > 0 Then
                _GroupRepository.RemoveCategory(GroupID, CategoryID)
            End If
        End Sub


        Public Sub UpdateGroup(ByVal GroupID As Integer, ByVal Name As String, ByVal Description As String)
            ' A non-positive ID or an empty name leaves the group unchanged.
            If GroupID > 0 AndAlso Name <> "" Then
                _GroupRepository.Update(GroupID, Name, Description)
            End If
        End Sub

        Public Sub UpdateCategorySequence(ByVal GroupID As Integer, ByVal CategoryID As Integer, ByVal Sequence As Integer)
            ' Sequence must be at least 1, and both IDs must be positive.
            If GroupID > 0 AndAlso CategoryID > 0 AndAlso Sequence > 0 Then
                _GroupRepository.UpdateSequence(GroupID, CategoryID, Sequence)
            End If
        End Sub

        Public Function AddCategory(ByVal GroupID As Integer, ByVal CategoryID As Integer) As Categories_Groups
            ' When either ID is not positive, the function ends without a Return, so the caller
            ' gets Nothing.
            If GroupID > 0 AndAlso CategoryID > 0 Then
                Return _GroupRepository.AddCategory(GroupID, CategoryID)
            End If
        End Function

    End Class

End Namespace
