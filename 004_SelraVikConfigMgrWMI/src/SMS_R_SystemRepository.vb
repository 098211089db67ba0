Imports System.ComponentModel.DataAnnotations

Public Class SMS_R_SystemRepository
    Inherits SMS_BaseRepository(Of SMS_R_System)

    Public Sub New(connectionManager As ConnectionManager)
        MyBase.New(connectionManager)

        _SearchProperties = "Name,NetbiosName".Split(",")
    End Sub

    ''' <summary>
    ''' Finds Devices using the given criteria
    ''' </summary>
    ''' <param name="MacAddress">The Mac address</param>
    ''' <param name="UUID">The Universally unique identifier</param>
    ''' <returns>Enumerable List of System Objects matching the given criteria</returns>
    Public Overloads Function Find(MacAddress As String, UUID As String) As IEnumerable(Of SMS_R_System)

        Dim searchProperties As New Dictionary(Of String, String)

        If Not String.IsNullOrEmpty(MacAddress) Then
            ' Either criterion alone is enough. When both are given, both go into the same
            ' search dictionary.
            searchProperties.Add("MacAddresses", MacAddress)
        End If

        If Not String.IsNullOrEmpty(UUID) Then
            searchProperties.Add("SMBIOSGUID", UUID)
        End If

        ' At least one argument must be non-empty. Otherwise an ArgumentNullException without
        ' a parameter name is thrown.
        If searchProperties.Count > 0 Then
            Return Me.Find(searchProperties)
        End If

        _Logger.Error("No MACAddress or UUID supplied. Skipping further processing.")
        Throw New ArgumentNullException()
    End Function

End Class
