' Gives create, read, update and delete access to lists and their entries through one MDTEntities
' object context, and each write is committed at once with SaveChanges. Either constructor
' supplies the context. If the string is empty or the passed context is Nothing, the context stays
' Nothing and any later call that reaches it throws. Update and Delete load the tracked list
' through Get(ListID) before changing it. AddListEntry puts each new entry after the highest
' sequence already in its list.
Imports NLog

Public Class ListRepository

#Region "Internals"

    ''' <summary>
    ''' Shared by every method. A context passed to the second constructor is used as is, so
    ''' SaveChanges here also saves any other pending changes that context tracks.
    ''' </summary>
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
                logger.Debug("Creating new ListRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate ListRepository.")
            End If
        Catch ex As Exception
            logger.ErrorException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Uses the caller's context instead of creating one. Unlike the string overload, exceptions
    ''' here are only logged at debug level and are not rethrown.
    ''' </summary>
    Public Sub New(MDTContext As MDTEntities)
        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new ListRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate ListRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub

#End Region

#Region "List Methods"

    ''' <summary>
    ''' Returns the entity set as an unexecuted query, so callers can add filters and the database
    ''' is only read when the result is enumerated.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of List)
        Return context.Lists
    End Function

    Public Function [Get](ListID As Integer) As List

        'List.ListEntries should be included b/c of
        'lazy loading the last Query on ListEntries will reset the filter
        Return (From l In context.Lists.Include("ListEntries")
                Where l.ID = ListID).FirstOrDefault

    End Function

    ''' <summary>
    ''' Only Name, Description and Multiple are copied into a fresh List, so the caller's object
    ''' stays untracked and its ID is ignored. When NewList is Nothing, an unsaved empty List is
    ''' returned.
    ''' </summary>
    Public Function Add(NewList As List) As List
        Dim result As New List

        If Not IsNothing(NewList) Then
            result.Name = NewList.Name
            result.Description = NewList.Description
            result.Multiple = NewList.Multiple

            context.AddToLists(result)
            context.SaveChanges()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Copies values onto the tracked entity loaded by Get. An empty Name keeps the stored name,
    ''' but Description and Multiple are always overwritten, even with Nothing. Returns Nothing when
    ''' the argument is Nothing or no list has that ID.
    ''' </summary>
    Public Function Update(List As List) As List
        Dim curList As List

        If Not IsNothing(List) Then
            curList = Me.Get(List.ID)

            If Not IsNothing(curList) Then
                If Not String.IsNullOrEmpty(List.Name) Then curList.Name = List.Name
                curList.Description = List.Description
                curList.Multiple = List.Multiple

                context.SaveChanges()
            End If
        End If

        Return curList
    End Function


    Public Sub Delete(ListID As Integer)
        Dim curList As List = Me.Get(ListID)
        If curList IsNot Nothing Then

            ' Related Settings_Categories needs to be deleted first to avoid referential integrity
            For Each cat In curList.Settings_Categories.ToList
                context.DeleteObject(cat)
            Next

            ' The categories are deleted first, so a single SaveChanges removes them and the list
            ' together. An unknown ListID is ignored without error.
            context.DeleteObject(curList)
            context.SaveChanges()
        End If
    End Sub

#End Region

#Region "List Entries"

    ''' <summary>
    ''' Appends the entry to the end of its list. With sequences 1, 2 and 5 in the list, Max gives 5
    ''' and the new entry gets 6. In an empty list, sequence stays 0 and becomes 1. Nothing or empty
    ''' Text and Value are stored as empty strings.
    ''' </summary>
    Public Function AddListEntry(NewEntry As ListEntry) As ListEntry
        Dim result As New ListEntry
        Dim sequence As Integer

        If Not IsNothing(NewEntry) Then
            result.ListID = NewEntry.ListID
            result.Text = IIf(String.IsNullOrEmpty(NewEntry.Text), "", NewEntry.Text)
            result.Value = IIf(String.IsNullOrEmpty(NewEntry.Value), "", NewEntry.Value)

            ' The count check keeps Max from running on an empty set, so sequence keeps its
            ' default of 0.
            If (From l In context.ListEntries
                Where l.ListID = result.ListID).Count > 0 Then

                sequence = CInt((From s In (From l In context.ListEntries
                                            Where l.ListID = result.ListID) Select seq = s.Sequence).Max)
            End If

            result.Sequence = sequence + 1

            context.AddToListEntries(result)
            context.SaveChanges()
        End If

        Return result
    End Function


    ''' <summary>
    ''' Updates a list entry with a new sequence number
    ''' </summary>
    Public Function UpdateListEntry(ListEntryId As Integer, Sequence As Integer) As ListEntry
        Dim result As ListEntry

        ' IDs of 0 or below skip the lookup and return Nothing, as does an unknown ID. The new
        ' sequence is not checked against other entries in the same list.
        If ListEntryId > 0 Then
            result = (From l In context.ListEntries
                      Where l.ID = ListEntryId).FirstOrDefault

            If Not IsNothing(result) Then
                result.Sequence = Sequence
                context.SaveChanges()
            End If
        End If

        Return result
    End Function


    ''' <summary>
    ''' Non-positive or unknown IDs are ignored without error.
    ''' </summary>
    Public Sub DeleteListEntry(ID As Integer)
        If ID > 0 Then
            Dim result As ListEntry = (From l In context.ListEntries
                       Where l.ID = ID).FirstOrDefault
            If Not IsNothing(result) Then
                context.DeleteObject(result)
                context.SaveChanges()
            End If
        End If
    End Sub

#End Region

End Class
