' Wraps Settings_PackageRepository so callers can list, read, add, edit, reorder and delete an
' identity's package entries by the full identity type name. Each call narrows the type to its key
' letter before it reaches the repository. Reads come back as Settings_PackageModel, while Add and
' Edit return the repository's entities.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports SelraVik.MDT.Model

''' <summary>
''' Package entries ("PackageID:ProgramName") are keyed by identity type, identity ID and sequence.
''' Only the first character of IdentityType is used as the key, so "Computer" is stored as "C".
''' </summary>
Public Class Settings_PackageService

    Private _Settings_PackageRepository As Settings_PackageRepository

    Public Sub New()
        Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _Settings_PackageRepository = New Settings_PackageRepository(ConnectionString)
    End Sub

    ''' <summary>
    ''' The identity's packages in sequence order.
    ''' </summary>
    Public Function GetList(ByVal IdentityType As String, ByVal IdentityID As Integer) As IQueryable(Of Settings_PackageModel)
        ' The query stays an IQueryable and runs only when the caller enumerates it. Each model's
        ' Type holds IdentityType as the caller passed it, not the stored one-letter key.
        Return From p In _Settings_PackageRepository.Get(Left(IdentityType, 1), IdentityID)
               Order By p.Sequence
               Select New Settings_PackageModel With {.ID = p.ID, .Sequence = p.Sequence, .Type = IdentityType, .Value = p.Packages}
    End Function

    Public Function [Get](ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Settings_PackageModel
        Dim Settings_Package As Settings_Package = _Settings_PackageRepository.Get(Left(IdentityType, 1), IdentityID, Sequence)
        Return New Settings_PackageModel With {.ID = Settings_Package.ID, .Sequence = Settings_Package.Sequence, .Type = Settings_Package.Type, .Value = Settings_Package.Packages}
    End Function

    Public Function Add(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Package As String) As Settings_Package
        Return _Settings_PackageRepository.Add(Left(IdentityType, 1), IdentityID, Package)
    End Function

    Public Function Edit(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Package As String) As Settings_Package
        Return _Settings_PackageRepository.Edit(Left(IdentityType, 1), IdentityID, Sequence, Package)
    End Function

    ''' <summary>
    ''' Rewrites the whole order. An empty list leaves the stored entries as they are. Otherwise
    ''' every stored entry is removed and the list's values are added back in list order. Each item
    ''' takes the sequence the repository assigned, and the returned list holds those sequences.
    ''' </summary>
    Public Function EditSequence(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As List(Of Settings_PackageModel)) As List(Of Settings_PackageModel)
        If Sequence.Count > 0 Then
            ' ToList loads the entries before the loop deletes them, so no deletion runs while the
            ' query is still being read.
            For Each Item As Settings_Package In _Settings_PackageRepository.Get(Left(IdentityType, 1), IdentityID).ToList
                _Settings_PackageRepository.Delete(Item)
            Next
            For Each Item As Settings_PackageModel In Sequence
                Item.Sequence = _Settings_PackageRepository.Add(Left(IdentityType, 1), IdentityID, Item.Value).Sequence
            Next
        End If
        Return Sequence
    End Function

    Public Function Delete(ByVal IdentityType As String, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Boolean
        Return _Settings_PackageRepository.Delete(Left(IdentityType, 1), IdentityID, Sequence)
    End Function

End Class
