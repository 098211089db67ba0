' Passes admin list operations straight to ListRepository. It lists lists by name, reads, adds and
' updates a list, and adds, deletes and re-sequences list entries. It adds no checks of its own,
' so any rule on names, IDs or sequences lies with the repository.
Imports SelraVik.MDT.Model

Namespace Areas.Admin
    Public Class ListService
        Private _ListRepository As ListRepository

        Sub New()
            'Init repositories
            Dim connString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
            Dim entities As MDTEntities = New MDTEntities(connString)
            _ListRepository = New ListRepository(entities)
        End Sub

        Sub New(ByVal ListRepository As ListRepository)
            _ListRepository = ListRepository
        End Sub

        Public Function GetLists() As IQueryable(Of ListListModel)
            ' Multiple is carried into the list model along with the name and description.
            Return From a In _ListRepository.Get().OrderBy(Function(a) a.Name) _
                Select New ListListModel With {.ID = a.ID, .Name = a.Name, .Description = a.Description, .Multiple = a.Multiple}
        End Function


        Public Function GetList(ByVal ListID As Integer) As List
            Dim list As List = _ListRepository.Get(ListID)
            Return list
        End Function

        Public Function AddList(ByVal NewList As List) As List
            Return _ListRepository.Add(NewList)
        End Function

        Public Function UpdateList(ByVal ID As Integer, ByVal Name As String, ByVal Description As String, ByVal Multiple As Boolean) As List
            ' A new List with only ID, Name, Description and Multiple set is handed to the
            ' repository. The object the repository returns is what the caller gets.
            Dim list As New List()
            list.ID = ID
            list.Name = Name
            list.Description = Description
            list.Multiple = Multiple
            list = _ListRepository.Update(list)
            Return list
        End Function

        Public Function AddListEntry(ByVal NewEntry As ListEntry) As ListEntry
            Return _ListRepository.AddListEntry(NewEntry)
        End Function

        Public Sub DeleteListEntry(ByVal ListEntryID As Integer)
            _ListRepository.DeleteListEntry(ListEntryID)
        End Sub

        Public Function UpdateEntrySequence(ByVal ListEntryID As Integer, ByVal Sequence As Integer) As ListEntry
            ' Only the entry ID and its new sequence are sent.
            Return _ListRepository.UpdateListEntry(ListEntryID, Sequence)
        End Function

    End Class
End Namespace
