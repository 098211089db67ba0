Imports SelraVik.MDT.Model
Imports System.Web.Mvc

Namespace Areas.Admin
    ''' <summary>
    ''' Admin operations on setting categories and the settings linked to each one.
    ''' </summary>
    Public Class CategoryService
        Private _CategoryRepository As CategoryRepository
        Private _ListRepository As ListRepository
        Private _Settings_CategoryRepository As Settings_CategoryRepository
        Private _SettingsRepository As Settings_Repository


        ''' <summary>
        ''' One MDTEntities instance is shared by all four repositories, so they all work in the
        ''' same context.
        ''' </summary>
        Sub New()
            'Init repositories
            Dim connString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
            Dim entities As MDTEntities = New MDTEntities(connString)
            _CategoryRepository = New CategoryRepository(entities)
            _ListRepository = New ListRepository(entities)
            _Settings_CategoryRepository = New Settings_CategoryRepository(entities)
            _SettingsRepository = New Settings_Repository(entities)
        End Sub

        Sub New(ByVal CategoryRepository As CategoryRepository, ByVal ListRepository As ListRepository, ByVal Settings_CategoryRepository As Settings_CategoryRepository, SettingsRepository As Settings_Repository)
            _CategoryRepository = CategoryRepository
            _ListRepository = ListRepository
            _Settings_CategoryRepository = Settings_CategoryRepository
            _SettingsRepository = SettingsRepository
        End Sub

        ''' <summary>
        ''' Sorted by name. The query runs only when the result is enumerated.
        ''' </summary>
        Public Function GetCategories() As IQueryable(Of CategoryListModel)
            Return From a In _CategoryRepository.Get().OrderBy(Function(a) a.Name) _
                Select New CategoryListModel With {.ID = a.ID, .Name = a.Name, .Description = a.Description}
        End Function

        Public Function GetCategory(ByVal CategoryID As Integer) As CategoryFormModel
            Dim setting As CategoryFormModel = New CategoryFormModel()

            setting.Category = _CategoryRepository.Get(CategoryID)
            setting.NewSetting = New SettingFormModel()

            Dim availableSettings As List(Of String) = _SettingsRepository.Get()
            Dim assignedSettings As List(Of String) = New List(Of String)
            Dim categorySettings As List(Of Settings_Category) = _Settings_CategoryRepository.Get(CategoryID).ToList()

            ' Keeps only the setting names not yet linked to this category. Despite its name,
            ' assignedSettings holds these unlinked names, which are offered as choices for a new
            ' setting.
            For Each item As String In availableSettings
                Dim found As Boolean = False
                For Each entry As Settings_Category In categorySettings
                    If item = entry.Column_Name Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    assignedSettings.Add(item)
                End If
            Next

            setting.NewSetting.Settings = assignedSettings
            setting.NewSetting.Lists = _ListRepository.Get().ToList()
            ' Both inserts go to index 0, so the final order is Text, Password, then the stored
            ' lists. The negative IDs mark these two built-in input types apart from real list
            ' IDs.
            setting.NewSetting.Lists.Insert(0, New List With {.ID = -1, .Name = "Password"})
            setting.NewSetting.Lists.Insert(0, New List With {.ID = -2, .Name = "Text"})

            Return setting

        End Function

        Public Function GetCategoryReferences(ByVal Category As String) As IEnumerable(Of Settings_ElementReferenceModel)
            Dim result As IEnumerable(Of Settings_ElementReferenceModel)

            Return result
        End Function

        Public Function Add(ByVal Name As String, ByVal Description As String) As Category
            ' An empty name, or Nothing (which VB compares equal to ""), adds nothing and returns
            ' Nothing.
            If Name <> "" Then
                Return _CategoryRepository.Add(Name, Description)
            End If
            Return Nothing
        End Function

        Public Sub DeleteCategory(ByVal CategoryID As Integer)
            _CategoryRepository.Delete(CategoryID)
        End Sub

        Public Sub DeleteSetting(ByVal CategoryID As Integer, ByVal SettingName As String)
            ' Calls with a non-positive ID or an empty setting name are silently ignored.
            If CategoryID > 0 AndAlso SettingName <> "" Then
                _Settings_CategoryRepository.Delete(CategoryID, SettingName)
            End If
        End Sub

        Public Sub UpdateCategory(ByVal CategoryID As Integer, ByVal Name As String, ByVal Description As String)
            If CategoryID > 0 AndAlso Name <> "" Then
                _CategoryRepository.Update(CategoryID, Name, Description)
            End If
        End Sub


        Public Sub UpdateSettingSequence(ByVal CategoryID As Integer, ByVal Column_Name As String, ByVal Sequence As Integer)
            ' Sequence must be 1 or more. Zero or negative values leave the order unchanged.
            If CategoryID > 0 AndAlso Column_Name <> "" AndAlso Sequence > 0 Then
                _Settings_CategoryRepository.Update(CategoryID, Column_Name, Sequence)
            End If
        End Sub

        Public Function AddSetting(ByVal NewSetting As Settings_Category) As Settings_Category
            ' A Nothing setting, a non-positive category ID or an empty column name skips the
            ' insert.
            If NewSetting IsNot Nothing AndAlso NewSetting.CategoryID > 0 AndAlso NewSetting.Column_Name <> "" Then
                _Settings_CategoryRepository.Add(NewSetting)
            End If
        End Function
    End Class

End Namespace
