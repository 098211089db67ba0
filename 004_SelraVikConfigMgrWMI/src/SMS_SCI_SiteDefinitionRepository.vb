Imports SelraVik.WMI

Public Class SMS_SCI_SiteDefinitionRepository
    Inherits SMS_BaseRepository(Of SMS_SCI_SiteDefinition)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
    End Sub

    ''' <summary>
    ''' Finds Organizationals by their SiteCode
    ''' </summary>
    ''' <param name="SiteCode">SiteCode of the required organization</param>
    ''' <returns>SMS_SCI_SiteDefinition objects representing the required SiteCode</returns>
    Public Function GetBySite(SiteCode As String) As SMS_SCI_SiteDefinition
        _Logger.Debug("Called GetBySite for SiteCode {0}.", SiteCode)

        ' Placeholder; replaced by the lookup result, which may be Nothing.
        Dim result As New SMS_SCI_SiteDefinition

        If String.IsNullOrEmpty(SiteCode) Then
            _Logger.Error("No SiteCode supplied.")
            Throw New ArgumentNullException("SiteCode")
        End If

        Try
            ' Same escaping as in the configuration lookup: backslashes first, then single
            ' quotes.
            Dim query As String = String.Format("SiteCode = '{0}'", SiteCode.Replace("\", "\\").Replace("'", "\'"))

            ' FirstOrDefault returns Nothing when no site matches, and drops any further
            ' matches.
            result = Me.Find(query).FirstOrDefault
        Catch ex As Management.ManagementException
            _Logger.Error("Error on GetBySite: {0}", ex.ErrorInformation.Properties("Description"))
            Throw
        Catch ex As Exception
            _Logger.ErrorException("Exception on GetBySite: " & ex.Message, ex)
            Throw
        End Try
        Return result
    End Function

End Class
