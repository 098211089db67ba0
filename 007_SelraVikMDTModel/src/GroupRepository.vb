''' <summary>
''' Manages Group rows and their links to categories through the Categories_Groups table, on an
''' MDTentities context that a constructor sets once. Groups are created under a unique name and can
''' be edited. A group can be deleted only while another group remains, and its access roles move to
''' a group that survives. Each category link carries a Sequence used for ordering: AddCategory
''' appends at the end, while UpdateSequence and RemoveCategory change one link and leave the others
''' alone. Every method that changes data saves at once.
''' </summary>
Public Class GroupRepository
    Private ReadOnly context As MDTentities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' With an empty string the context stays Nothing. Errors while building the context are
    ''' logged at debug level and passed on.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)
        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new GroupRepository")

                Me.context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate GroupRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    Public Sub New(ByVal MDTContext As MDTEntities)
        Try
            If Not MDTContext Is Nothing Then
                logger.Debug("Creating new GroupRepository")

                Me.context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate GroupRepository.")
            End If
        Catch ex As Exception
            ' As in ComputerRepository, an exception here is logged and not rethrown.
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub

    Public Function [Get]() As IQueryable(Of Group)
        Return Me.context.Groups
    End Function

    Public Function [Get](ByVal GroupID As Integer) As Group
        ' Eager-loads the whole chain from the group through its category links, categories,
        ' setting links, lists and list entries, so the returned group can be walked without
        ' further queries on the context.
        Dim returnGroup = From g In Me.context.Groups.Include("Categories_Groups").Include("Categories_Groups.Category").Include("Categories_Groups.Category.Settings_Categories").Include("Categories_Groups.Category.Settings_Categories.List").Include("Categories_Groups.Category.Settings_Categories.List.ListEntries")
            Where g.ID = GroupID

        Return returnGroup.FirstOrDefault()
    End Function


    Public Function Add(ByVal Name As String, ByVal Description As String) As Group
        Dim returnGroup As Group
        ' An empty Name creates nothing and returns Nothing, since returnGroup is never set.
        If Name <> "" Then
            Dim query = From g In Me.context.Groups
                Where g.Name = Name

            Dim exists As Group = query.FirstOrDefault()

            ' Names are kept unique here: a name already in use returns that group and ignores
            ' Description.
            If Not exists Is Nothing Then
                returnGroup = exists
            Else
                returnGroup = New Group()
                returnGroup.Name = Name
                returnGroup.Description = Description

                Me.context.AddToGroups(returnGroup)
                Me.context.SaveChanges()
            End If
        End If

        Return returnGroup
    End Function

    Public Sub Delete(ByVal GroupID As Integer)
        Dim Group = From g In Me.context.Groups
            Where g.ID = GroupID

        Dim ExistingGroup As Group = Group.FirstOrDefault()

        If Not ExistingGroup Is Nothing Then

            ' The last group cannot be removed: when the table holds one group, the call returns
            ' with nothing changed.
            If Me.context.Groups.Count() <= 1 Then
                logger.Debug("Last Group. Delete not possible!")
                Exit Sub
            End If

            ' The category links are deleted and saved first, because they point at the group
            ' being removed.
            Dim Categories_Groups = (From cg In Me.context.Categories_Groups Where cg.GroupID = GroupID).ToList()
            For Each Categoriy_Group As Categories_Groups In Categories_Groups
                Me.context.DeleteObject(Categoriy_Group)
            Next

            Me.context.SaveChanges()

            Dim AccessRoles = (From ar In Me.context.AccessRoles Where ar.GroupID = GroupID).ToList()

            ' Access roles move to the remaining group with the lowest ID. For example, with
            ' groups 1, 2 and 3, deleting 1 moves its roles to 2, and deleting 2 moves them to 1.
            Dim Grp = (From g In Me.context.Groups Where g.ID <> ExistingGroup.ID Order By g.ID).FirstOrDefault()

            For Each AccessRole In AccessRoles
                AccessRole.Group = Grp
            Next

            Me.context.SaveChanges()


            ' The group is removed only after its links and access roles no longer refer to it.
            Me.context.DeleteObject(ExistingGroup)
            Me.context.SaveChanges()
        End If
    End Sub

    Public Sub Update(ByVal GroupID As Integer, ByVal Name As String, ByVal Description As String)
        If GroupID > 0 Then
            Dim ExistingGroup = (From g In Me.context.Groups
                Where g.ID = GroupID).FirstOrDefault()

            If Not ExistingGroup Is Nothing Then
                ' An empty Name keeps the old name, but Description is copied even when it is
                ' empty.
                If ExistingGroup.Name <> Name AndAlso Name <> "" Then
                    ExistingGroup.Name = Name
                End If

                If ExistingGroup.Description <> Description Then
                    ExistingGroup.Description = Description
                End If

                Me.context.SaveChanges()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Links a category to the group after its other categories; an existing link is returned as
    ''' it is.
    ''' </summary>
    Public Function AddCategory(ByVal GroupID As Integer, ByVal CategoryID As Integer) As Categories_Groups
        Dim Link = (From cg In Me.context.Categories_Groups
            Where cg.GroupID = GroupID And cg.CategoryID = CategoryID).FirstOrDefault()

        If Link Is Nothing Then
            Link = New Categories_Groups()
            Link.GroupID = GroupID
            Link.CategoryID = CategoryID
            ' Places the new link after the group's existing ones: with three links, the new one
            ' gets Sequence 4.
            Link.Sequence = (From cg In Me.context.Categories_Groups Where cg.GroupID = GroupID).Count() + 1
            Me.context.AddToCategories_Groups(Link)
            Me.context.SaveChanges()
        End If

        Return Link
    End Function

    Public Sub UpdateSequence(ByVal GroupID As Integer, ByVal CategoryID As Integer, ByVal Sequence As Integer)
        ' Zero or negative arguments are ignored. Only this link's Sequence changes, and the other
        ' links keep theirs.
        If GroupID > 0 AndAlso CategoryID > 0 AndAlso Sequence > 0 Then

            Dim ExistingCategories_Groups = (From cg In Me.context.Categories_Groups
                Where cg.GroupID = GroupID And cg.CategoryID = CategoryID).FirstOrDefault()

            If Not ExistingCategories_Groups Is Nothing Then
                ExistingCategories_Groups.Sequence = Sequence
                Me.context.SaveChanges()
            End If
        End If
    End Sub

    Public Sub RemoveCategory(ByVal GroupID As Integer, ByVal CategoryID As Integer)
        If GroupID > 0 AndAlso CategoryID > 0 Then

            Dim ExistingCategories_Groups = (From cg In Me.context.Categories_Groups
                Where cg.GroupID = GroupID And cg.CategoryID = CategoryID).FirstOrDefault()

            ' The remaining links keep their sequences as they are, and a missing link is ignored.
            If Not ExistingCategories_Groups Is Nothing Then
                Me.context.DeleteObject(ExistingCategories_Groups)
                Me.context.SaveChanges()
            End If
        End If
    End Sub
End Class
