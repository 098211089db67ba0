Imports System.Data.Objects

Public Class Settings_Repository
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger
    Public Sub New(ByVal ConnectionString As String)
        Try
            ' A Nothing string also equals "" in Visual Basic; either way context stays Nothing
            ' and later calls fail.
            If ConnectionString <> "" Then
                logger.Debug("Creating new Settings_Repository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate Settings_Repository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub
    Public Sub New(ByVal MDTContext As MDTEntities)
        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new Settings_Repository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate Settings_Repository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Each setting is a column of dbo.Settings, so the setting names are its column names other
    ''' than Type and ID, sorted by name.
    ''' </summary>
    Public Function [Get]() As List(Of String)
        Dim ColumnList As New List(Of String)
        Dim SQL As String

        SQL = "Select column_name FROM information_schema.columns "
        SQL &= "WHERE table_name = 'Settings' AND column_name NOT IN ('Type', 'ID') ORDER BY column_name"

        For Each column As String In context.ExecuteStoreQuery(Of String)(SQL)
            ColumnList.Add(column)
        Next

        Return ColumnList
    End Function
    ''' <summary>
    ''' Returns one identity's settings as name/value pairs, first creating its record through
    ''' ValidateSetting if it is missing.
    ''' </summary>
    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer) As IEnumerable(Of SimpleSetting)
        Dim SQL As String
        Dim Result As ObjectResult(Of SimpleSetting)

        ValidateSetting(IdentityType, IdentityID)

        ' The row becomes XML with one attribute per column, and nodes('row/@*') splits it back
        ' into one row per column. A row with ID 5, Type 'C' and OSInstall 'YES' yields (ID, 5),
        ' (Type, C), (OSInstall, YES). FOR XML RAW omits NULL columns.
        SQL = "SELECT t.c.value('local-name(.)', 'NVARCHAR(250)') as [Name]"
        SQL &= ",t.c.value('.', 'NVARCHAR(250)') as [Value] "
        SQL &= "FROM "
        SQL &= vbTab & "(SELECT "
        SQL &= "(SELECT t.* FOR XML RAW, TYPE) as x "
        SQL &= "FROM dbo.Settings t  "
        SQL &= String.Format("WHERE ID = {0} AND Type = '{1}')v ", IdentityID, Replace(IdentityType, "'", "''"))
        SQL &= "CROSS APPLY v.x.nodes('row/@*') AS t(c) "

        Try
            Result = context.ExecuteStoreQuery(Of SimpleSetting)(SQL)
        Catch ex As Exception
            logger.ErrorException(String.Format("Exception happend while getting list of settings for {0} {1}.", IdentityType, IdentityID), ex)
            Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            Throw
        End Try

        Return Result
    End Function
    Public Function Add(ByVal Setting As String) As String
    End Function
    ''' <summary>
    ''' Writes the given settings to one identity's row in a single UPDATE, and does nothing unless
    ''' the list has entries and the ID is positive.
    ''' </summary>
    Public Sub Edit(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Settings As List(Of SimpleSetting))
        Dim SQL As String
        Dim FirstRun As Boolean

        If Settings.Count > 0 AndAlso IdentityID > 0 AndAlso IdentityType <> "" Then
            SQL = "UPDATE dbo.Settings SET"
            FirstRun = True

            ' For Type 'C', ID 5 and the pairs (OSInstall, YES) and (Home Page, x), the command is
            ' UPDATE dbo.Settings SET[OSInstall] = 'YES', [Home Page] = 'x' WHERE ID = 5 AND Type
            ' = 'C'.
            For Each Setting As SimpleSetting In Settings
                If FirstRun Then
                    SQL &= String.Format("[{0}] = '{1}'", Replace(Setting.Name, "]", "]]"), Replace(Setting.Value, "'", "''"))
                    FirstRun = False
                Else
                    SQL &= String.Format(", [{0}] = '{1}'", Replace(Setting.Name, "]", "]]"), Replace(Setting.Value, "'", "''"))
                End If

            Next

            SQL &= String.Format(" WHERE ID = {0} AND Type = '{1}'", IdentityID, Replace(IdentityType, "'", "''"))

            Try
                context.ExecuteStoreCommand(SQL)
            Catch ex As Exception
                logger.ErrorException(String.Format("Exception happend while Updating settings for {0} {1}.", IdentityType, IdentityID), ex)
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Throw
            End Try

        End If

    End Sub
    ''' <summary>
    ''' Adds a setting as a new nvarchar(255) column unless a column of that name exists. Returns
    ''' False for an empty name or a failed command, which is logged rather than rethrown.
    ''' </summary>
    Public Function Create(ByVal Setting As String) As Boolean
        Dim SQL As String
        Dim Result As Boolean = False
        Dim ColumnName As String

        If Not String.IsNullOrEmpty(Setting) Then
            ' ] is doubled for the bracketed identifier, and ' is doubled because the name sits
            ' inside the @SQL literal. The existence check compares the name as a value, so it
            ' only doubles quotes.
            ColumnName = Replace(Replace(Setting, "]", "]]"), "'", "''")

            SQL = "IF NOT EXISTS ("
            SQL &= "SELECT * FROM information_schema.COLUMNS "
            SQL &= String.Format("WHERE column_name='{0}' ", Replace(Setting, "'", "''"))
            SQL &= "AND table_name = 'Settings') "

            SQL &= "BEGIN "
            ' EXEC compiles the UPDATE only after the column exists; in the same batch SQL Server
            ' would reject the new column name.
            SQL &= "DECLARE @SQL nvarchar(500) "
            SQL &= String.Format("SET @SQL = 'ALTER TABLE [dbo].[Settings] ADD [{0}] [nvarchar] (255) NULL DEFAULT('''')' ", ColumnName)
            SQL &= "EXEC(@SQL) "
            ' A new nullable column with a DEFAULT stays NULL in existing rows, so they are set to
            ' an empty string.
            SQL &= String.Format("SET @SQL = 'UPDATE [dbo].[Settings] SET [{0}] = '''' WHERE [{0}] IS NULL'", ColumnName)
            SQL &= "EXEC(@SQL) "
            SQL &= "End"

            Try
                context.ExecuteStoreCommand(SQL)
            Catch ex As Exception
                logger.ErrorException(String.Format("Exception happend while creating setting {0}.", Setting), ex)
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                Return False
            End Try

            ' Refreshes the views' metadata to include the column; a failure is only logged, so
            ' Create still returns True.
            RefreshViews()

            Result = True
        End If

        Return Result
    End Function
    Private Sub RefreshViews()
        Dim SQL As String

        SQL = "EXECUTE sp_refreshview N'ComputerSettings';"
        SQL &= "EXECUTE sp_refreshview N'LocationSettings';"
        SQL &= "EXECUTE sp_refreshview N'MakeModelSettings';"
        SQL &= "EXECUTE sp_refreshview N'RoleSettings';"

        Try
            context.ExecuteStoreCommand(SQL)
        Catch ex As Exception
            logger.ErrorException("Exception happend while refreshing views.", ex)
            Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Creates and saves a CoreSetting with OSInstall YES when none matches the type and ID, so
    ''' that reads find a record.
    ''' </summary>
    Private Sub ValidateSetting(ByVal IdentityType As Char, ByVal IdentityID As Integer)
        Dim CoreSetting As CoreSetting

        CoreSetting = context.CoreSettings.Where(Function(s) s.Type = IdentityType AndAlso s.Id = IdentityID).FirstOrDefault

        If CoreSetting Is Nothing Then
            CoreSetting = New CoreSetting

            CoreSetting.Type = IdentityType
            CoreSetting.Id = IdentityID
            CoreSetting.OSInstall = "YES"

            context.AddToCoreSettings(CoreSetting)
            context.SaveChanges()
        End If
    End Sub

End Class
