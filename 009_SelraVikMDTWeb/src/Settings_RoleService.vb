' Serves an identity's role entries through two repositories that share the entity connection
' string built in the constructor. Settings_RoleRepository holds the entries themselves.
' RoleRepository supplies the roles the identity can still be given. Each call narrows the
' identity type to its key letter first.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports SelraVik.MDT.Model

''' <summary>
''' Role entries are keyed by identity type, identity ID and sequence. Only the first character of
''' IdentityType is used as the key, so "Computer" is looked up and stored as "C".
''' </summary>
Public Class Settings_RoleService

    Private _Settings_RoleRepository As Settings_RoleRepository
    Private _RoleRepository As RoleRepository

    Public Sub New()
        Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _Settings_RoleRepository = New Settings_RoleRepository(ConnectionString)
        _RoleRepository = New RoleRepository(ConnectionString)
    End Sub

    ''' <summary>
    ''' The identity's roles in sequence order.
    ''' </summary>
    Public Function GetList(ByVal IdentityType As String, ByVal IdentityID As Integer) As IQueryable(Of Settings_RoleModel)
        ' The query stays an IQueryable and runs only when the caller enumerates it. Each model's
        ' Type holds IdentityType as the caller passed it, not the stored one-letter key.
        Return From r In _Settings_RoleRepository.Get(Left(IdentityType, 1), IdentityID)
               Order By r.Sequence
               Select New Settings_RoleModel With {.ID = r.ID, .Sequence = r.Sequence, .Type = IdentityType, .Value = r.Role}
    End Function

    ''' <summary>
    ''' The roles not yet given to the identity, by name.
    ''' </summary>
    Public Function GetAvailable(ByVal IdentityType As String, ByVal IdentityID As Integer) As SelectList
        ' Names are sorted and projected before ToList, so the SelectList holds plain strings that
        ' serve as both value and text.
        Return New SelectList(_RoleRepository.GetAvailable(Left(IdentityType, 1), IdentityID).OrderBy(Function(r) r.Role).Select(Function(r) r.Role).ToList)
    End Function

    Public Function [Get](ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Settings_RoleModel
        Dim Settings_Role As Settings_Role = _Settings_RoleRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)
        Return New Settings_RoleModel With {.ID = Settings_Role.ID, .Sequence = Settings_Role.Sequence, .Type = Settings_Role.Type, .Value = Settings_Role.Role}
    End Function

    Public Function Add(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Role As String) As Settings_Role
        Return _Settings_RoleRepository.Add(Left(IdentityType, 1), IdentityID, Role)
    End Function

    Public Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Role As String) As Settings_Role
        Return _Settings_RoleRepository.Edit(Left(IdentityType, 1), IdentityID, Sequence, Role)
    End Function

    ''' <summary>
    ''' Rewrites the whole order. An empty list leaves the stored roles untouched. Otherwise every
    ''' stored entry is deleted and the list's values are added back in list order. Each item's
    ''' Sequence is overwritten with the one the repository assigned, so the returned list reflects
    ''' the new numbering.
    ''' </summary>
    Public Function EditSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As List(Of Settings_RoleModel)) As List(Of Settings_RoleModel)
        If Sequence.Count > 0 Then
            ' ToList loads the entries before the loop deletes them, so no deletion runs while the
            ' query is still being read.
            For Each Item As Settings_Role In _Settings_RoleRepository.Get(Left(IdentityType, 1), IdentityID).ToList
                _Settings_RoleRepository.Delete(Item)
            Next
            For Each Item As Settings_RoleModel In Sequence
                Item.Sequence = _Settings_RoleRepository.Add(Left(IdentityType, 1), IdentityID, Item.Value).Sequence
            Next
        End If
        Return Sequence
    End Function

    Public Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Boolean
        Return _Settings_RoleRepository.Delete(Left(IdentityType, 1), IdentityID, Sequence)
    End Function

End Class
