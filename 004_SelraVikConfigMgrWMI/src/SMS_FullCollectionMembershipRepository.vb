''' <summary>
''' Looks up SMS_FullCollectionMembership rows through the base repository, either by collection or
''' by resource. Both lookups follow one path: reject an empty ID, escape it with EscapeWql, format
''' it into a quoted WQL WHERE clause, then hand the query to the inherited ExecuteQuery.
''' </summary>
Public Class SMS_FullCollectionMembershipRepository
    Inherits SMS_BaseRepository(Of SMS_FullCollectionMembership)

    Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
        _SearchProperties = "CollectionID,ResourceID,Name".Split(","c)
    End Sub

    ''' <summary>
    '''   Escapes a value for use inside a quoted WQL string literal.
    ''' </summary>
    Private Shared Function EscapeWql(Value As String) As String
        If Value Is Nothing Then Return Nothing
        ' Backslashes are doubled before quotes are escaped, because the reverse order would
        ' double the backslash just added: O'Neil must become O\'Neil, not O\\'Neil.
        Return Value.Replace("\", "\\").Replace("'", "\'")
    End Function

    Public Function GetByCollection(CollectionID As String) As IEnumerable(Of SMS_FullCollectionMembership)

        _Logger.Debug("Called GetCollection for Collection {0}.", CollectionID)

        ' Null and empty are both rejected with ArgumentNullException, so no query runs without a
        ' filter value.
        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No CollectionID supplied.")
            Throw New ArgumentNullException("CollectionID")
        End If

        Try
            Dim Query As String = "SELECT * FROM SMS_FullCollectionMembership WHERE CollectionID = '{0}'"
            Query = String.Format(Query, EscapeWql(CollectionID))

            Return ExecuteQuery(Query)

        Catch ex As Exception
            _Logger.ErrorException("Exception on GetByCollection: " & ex.Message, ex)
            Throw
        End Try

    End Function

    Public Function GetByResource(ResourceID As String) As IEnumerable(Of SMS_FullCollectionMembership)

        _Logger.Debug("Called GetCollection for Resource {0}.", ResourceID)

        If String.IsNullOrEmpty(ResourceID) Then
            _Logger.Error("No ResourceID supplied.")
            Throw New ArgumentNullException("ResourceID")
        End If

        Try
            ' ResourceID arrives as text and is quoted like CollectionID, so escaping keeps a
            ' stray quote from ending the literal.
            Dim Query As String = "SELECT * FROM SMS_FullCollectionMembership WHERE ResourceID = '{0}'"
            Query = String.Format(Query, EscapeWql(ResourceID))

            Return ExecuteQuery(Query)

        Catch ex As Exception
            _Logger.ErrorException("Exception on GetByResource: " & ex.Message, ex)
            Throw
        End Try

    End Function

End Class
