''' <summary>
''' Reads, adds, reorders and removes Settings_Category rows through one MDTEntities context that
''' all methods share, either built from a connection string or handed in by the caller. The three
''' Get overloads narrow from all rows, to one category, to the single row matching both a category
''' and a column name. Delete reuses that last overload to find its target. Add works out the
''' setting's Type and Sequence before attaching it to its Category. Add, Update and Delete each
''' call SaveChanges themselves.
''' </summary>
Public Class Settings_CategoryRepository
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    ''' <summary>
    ''' If the string is empty, a warning is logged and context stays Nothing, so later calls on
    ''' this instance have no context to use. If creating the context throws, it is passed on.
    ''' </summary>
    Public Sub New(ByVal ConnectionString As String)

        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new Settings_CategoryRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate Settings_CategoryRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' A Nothing context is only logged and leaves context Nothing for every later call. Any
    ''' exception here is logged and not rethrown, unlike in the string constructor.
    ''' </summary>
    Public Sub New(ByVal MDTContext As MDTEntities)

        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new Settings_CategoryRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate Settings_CategoryRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try

    End Sub

    Public Function [Get]() As IQueryable(Of Settings_Category)
        Return context.Settings_Categories
    End Function

    Public Function [Get](ByVal CategoryID As Int32) As IQueryable(Of Settings_Category)
        Return context.Settings_Categories.Where(Function(s) s.CategoryID = CategoryID)
    End Function

    Public Function [Get](ByVal CategoryID As Int32, ByVal Column_Name As String) As Settings_Category
        Dim Setting As Settings_Category

        Setting = context.Settings_Categories.Where(Function(s) s.CategoryID = CategoryID And s.Column_Name = Column_Name).FirstOrDefault()
        Return Setting

    End Function

    Public Function Add(ByVal NewSetting As Settings_Category) As Settings_Category

        Dim Category As Category
        Dim list As List
        Dim ListID As Int32

        ' If Type is not a number, the exception is swallowed and ListID stays 0, so the setting
        ' falls through to Text.
        Try
            ListID = Convert.ToInt32(NewSetting.Type)
        Catch ex As Exception

        End Try

        ' -1 gives Password. A positive value gives List only when a List with that ID exists, and
        ' Text otherwise. Zero and any other negative value also give Text.
        If ListID = -1 Then
            NewSetting.Type = "Password"
        ElseIf ListID > 0 Then
            'Find List
            list = context.Lists.Where(Function(l) l.ID = ListID).FirstOrDefault()
            If list IsNot Nothing Then
                NewSetting.Type = "List"
                NewSetting.ListID = ListID
            Else
                NewSetting.Type = "Text"
            End If
        Else
            NewSetting.Type = "Text"
        End If

        'Find sequence number for new setting
        NewSetting.Sequence = context.Settings_Categories.Where(Function(s) s.CategoryID = NewSetting.CategoryID).Count() + 1

        ' Sequence was just set one past the category's current row count, so a category with 3
        ' settings gives the new one Sequence 4. If no Category matches, the setting is not
        ' attached, yet SaveChanges still runs.
        Category = context.Categories.Where(Function(c) c.ID = NewSetting.CategoryID).FirstOrDefault()

        If Category IsNot Nothing Then
            Category.Settings_Categories.Add(NewSetting)
        End If

        context.SaveChanges()
        Return NewSetting
    End Function

    Public Function Update(ByVal CategoryID As Int32, ByVal Column_Name As String, ByVal Sequence As Int32) As Settings_Category
        Dim Setting As Settings_Category

        ' Returns Nothing when any argument fails these checks or no row matches. A row whose
        ' Sequence already equals the value is returned without saving.
        If CategoryID > 0 AndAlso Column_Name <> "" AndAlso Sequence > 0 Then
            Setting = context.Settings_Categories.Where(Function(s) s.CategoryID = CategoryID And s.Column_Name = Column_Name).FirstOrDefault()
            If Setting IsNot Nothing AndAlso Setting.Sequence <> Sequence Then
                Setting.Sequence = Sequence
                context.SaveChanges()
            End If
        End If

        Return Setting
    End Function

    Public Sub Delete(ByVal CategoryID As Int32, ByVal Column_Name As String)
        Dim setting As Settings_Category

        ' When no row matches, nothing is deleted and nothing is saved.
        setting = [Get](CategoryID, Column_Name)
        If setting IsNot Nothing Then
            context.DeleteObject(setting)
            context.SaveChanges()
        End If

    End Sub

End Class
