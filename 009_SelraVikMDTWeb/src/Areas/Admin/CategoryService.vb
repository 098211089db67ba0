' Backs the admin screens for categories. It lists, edits and deletes categories, chooses which
' Settings columns belong to a category and in what order, and finds which identities hold values
' in those columns. The parameterless constructor builds one MDTEntities context and gives it to
' all four repositories, so they work against the same context. GetCategory gathers the data for a
' category's edit form. GetCategoryReferences queries the Settings table through the context, one
' query per category setting, and DeleteCategoryReference clears one such value through the
' settings repository.
Imports SelraVik.MDT.Model
Imports System.Web.Mvc

Namespace Areas.Admin
    Public Class CategoryService
        Private _CategoryRepository As CategoryRepository
        Private _ListRepository As ListRepository
        Private _Settings_CategoryRepository As Settings_CategoryRepository
        Private _SettingsRepository As Settings_Repository
        ''' <summary>
        ''' Set only by the parameterless constructor, to the same context its repositories use;
        ''' GetCategoryReferences is the only reader.
        ''' </summary>
        Private _Context As MDTEntities


        Sub New()
            'Init repositories
            Dim connString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
            Dim entities As MDTEntities = New MDTEntities(connString)
            _CategoryRepository = New CategoryRepository(entities)
            _ListRepository = New ListRepository(entities)
            _Settings_CategoryRepository = New Settings_CategoryRepository(entities)
            _SettingsRepository = New Settings_Repository(entities)
            _Context = entities
        End Sub

        ''' <summary>
        ''' Uses the given repositories as they are and does not set _Context.
        ''' </summary>
        Sub New(ByVal CategoryRepository As CategoryRepository, ByVal ListRepository As ListRepository, ByVal Settings_CategoryRepository As Settings_CategoryRepository, SettingsRepository As Settings_Repository)
            _CategoryRepository = CategoryRepository
            _ListRepository = ListRepository
            _Settings_CategoryRepository = Settings_CategoryRepository
            _SettingsRepository = SettingsRepository
        End Sub

        ''' <summary>
        ''' Each category becomes a list model with ID, name and description, ordered by name.
        ''' </summary>
        Public Function GetCategories() As IQueryable(Of CategoryListModel)
            Return From a In _CategoryRepository.Get().OrderBy(Function(a) a.Name) _
                Select New CategoryListModel With {.ID = a.ID, .Name = a.Name, .Description = a.Description}
        End Function

        ''' <summary>
        ''' Builds the edit form from the category itself and a NewSetting model. NewSetting offers
        ''' only the settings not yet in the category, plus the lists a new setting may take its
        ''' values from.
        ''' </summary>
        Public Function GetCategory(ByVal CategoryID As Integer) As CategoryFormModel
            Dim setting As CategoryFormModel = New CategoryFormModel()

            setting.Category = _CategoryRepository.Get(CategoryID)
            setting.NewSetting = New SettingFormModel()

            Dim availableSettings As List(Of String) = _SettingsRepository.Get()
            Dim assignedSettings As List(Of String) = New List(Of String)
            Dim categorySettings As List(Of Settings_Category) = _Settings_CategoryRepository.Get(CategoryID).ToList()

            ' Keeps each available setting name that matches no Column_Name already in the
            ' category. For example, available {A, B, C} with A assigned leaves {B, C}.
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
            ' Two pseudo-lists with negative IDs go ahead of the real lists. Each is inserted at
            ' index 0, so Text (-2) ends up first and Password (-1) second.
            setting.NewSetting.Lists.Insert(0, New List With {.ID = -1, .Name = "Password"})
            setting.NewSetting.Lists.Insert(0, New List With {.ID = -2, .Name = "Text"})

            Return setting

        End Function

        ''' <summary>
        ''' The identities whose Settings row holds a value in one of the category's settings: one
        ''' reference per identity and setting, the setting's column as ElementType and its
        ''' Sequence in the category as ElementSequence. Needs the context of the first constructor.
        ''' </summary>
        Public Function GetCategoryReferences(ByVal Category As String) As IEnumerable(Of Settings_ElementReferenceModel)
            Dim result As New List(Of Settings_ElementReferenceModel)
            ' An unknown category name gives 0 here.
            Dim CategoryID As Integer = (From c In _CategoryRepository.Get() Where c.Name = Category Select c.ID).FirstOrDefault()

            ' Type name and name of each identity by type code and ID, as the other reference lists show them
            Dim Identities As New Dictionary(Of String, String())
            ' Keys join the type letter and the ID, so "C" & 7 gives "C7", the same form as
            ' Row.Type & Row.ID below. A repeated key overwrites the earlier entry.
            For Each i In _Context.ComputerIdentities : Identities("C" & i.ID) = {MyRes.MDTResources.Computer, i.Description} : Next
            For Each i In _Context.LocationIdentities : Identities("L" & i.ID) = {MyRes.MDTResources.Location, i.Location} : Next
            For Each i In _Context.MakeModelIdentities : Identities("M" & i.ID) = {MyRes.MDTResources.MakeModel, i.Make & " " & i.Model} : Next
            For Each i In _Context.RoleIdentities : Identities("R" & i.ID) = {MyRes.MDTResources.Role, i.Role} : Next

            ' Settings are read in Sequence order and materialised first, so the results come
            ' grouped by setting in that order.
            For Each Setting As Settings_Category In _Settings_CategoryRepository.Get(CategoryID).OrderBy(Function(s) s.Sequence).ToList()
                ' A column name can't be a parameter; it is quoted as Settings_Repository quotes it.
                Dim SQL As String = String.Format("SELECT [Type], [ID], [{0}] AS [Value] FROM dbo.Settings WHERE [{0}] <> ''", Replace(Setting.Column_Name, "]", "]]"))
                For Each Row As SettingValue In _Context.ExecuteStoreQuery(Of SettingValue)(SQL).ToList()
                    ' Rows whose type and ID match no loaded identity are skipped, so such
                    ' Settings rows add nothing to the result.
                    If Identities.ContainsKey(Row.Type & Row.ID) Then
                        ' A Sequence of Nothing becomes 0 in ElementSequence.
                        result.Add(New Settings_ElementReferenceModel With {
                                   .IdentityID = Row.ID,
                                   .IdentityType = Row.Type,
                                   .IdentityTypeName = Identities(Row.Type & Row.ID)(0),
                                   .IdentityName = Identities(Row.Type & Row.ID)(1),
                                   .ElementType = Setting.Column_Name,
                                   .ElementValue = Row.Value,
                                   .ElementSequence = Setting.Sequence.GetValueOrDefault()})
                    End If
                Next
            Next

            Return result
        End Function

        ''' <summary>
        ''' Clears the value of the category's setting at Sequence in the Settings row of the identity.
        ''' </summary>
        Public Sub DeleteCategoryReference(ByVal Category As String, ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer)
            ' Takes the first category setting with that category name and Sequence; if none
            ' matches, nothing is changed.
            Dim Setting As Settings_Category = (From s In _Settings_CategoryRepository.Get() Where s.Category.Name = Category And s.Sequence = Sequence).FirstOrDefault()

            If Setting IsNot Nothing Then
                ' Only the first character of IdentityType is passed on. The column is sent with
                ' an empty value, which the <> '' filter in GetCategoryReferences treats as no
                ' reference.
                _SettingsRepository.Edit(Left(IdentityType, 1), IdentityID, New List(Of SimpleSetting) From {New SimpleSetting With {.Name = Setting.Column_Name, .Value = ""}})
            End If
        End Sub

        ''' <summary>A value of one setting column in a Settings row.</summary>
        Public Class SettingValue
            Public Property Type As String
            Public Property ID As Integer
            Public Property Value As String
        End Class

        Public Function Add(ByVal Name As String, ByVal Description As String) As Category
            ' An empty or Nothing name returns Nothing without touching the repository, because VB
            ' treats Nothing as equal to "".
            If Name <> "" Then
                Return _CategoryRepository.Add(Name, Description)
            End If
            Return Nothing
        End Function

        Public Sub DeleteCategory(ByVal CategoryID As Integer)
            ' The ID is passed on unchecked.
            _CategoryRepository.Delete(CategoryID)
        End Sub

        Public Sub DeleteSetting(ByVal CategoryID As Integer, ByVal SettingName As String)
            ' Invalid input is ignored silently, and the caller gets no sign that nothing was
            ' deleted.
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
            ' Sequences start at 1. A zero or negative sequence is ignored, as are a non-positive
            ' ID and an empty column name.
            If CategoryID > 0 AndAlso Column_Name <> "" AndAlso Sequence > 0 Then
                _Settings_CategoryRepository.Update(CategoryID, Column_Name, Sequence)
            End If
        End Sub

        Public Function AddSetting(ByVal NewSetting As Settings_Category) As Settings_Category
            ' Returns the same object that was handed to the repository. Returns Nothing when the
            ' argument is Nothing, has no positive CategoryID, or has an empty Column_Name.
            If NewSetting IsNot Nothing AndAlso NewSetting.CategoryID > 0 AndAlso NewSetting.Column_Name <> "" Then
                _Settings_CategoryRepository.Add(NewSetting)
                Return NewSetting
            End If
            Return Nothing
        End Function
    End Class

End Namespace
