''' <summary>
''' Looks up SMS_SCI_Configuration objects for one site by passing the inherited Find a filter of
''' the form SiteCode = '...'. Backslashes are doubled before single quotes are escaped, so O'K
''' becomes SiteCode = 'O\'K' and the added backslash is not doubled again. An empty SiteCode throws
''' ArgumentNullException. A ManagementException is logged and the empty list is returned, and other
''' exceptions are rethrown.
''' </summary>
Public Class SMS_SCI_ConfigurationRepository
    Inherits SMS_BaseRepository(Of SMS_SCI_Configuration)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
    End Sub

    ''' <summary>
    ''' Finds Configurations by their SiteCode
    ''' </summary>
    ''' <param name="SiteCode">SiteCode of the required configurations</param>
    ''' <returns>List of SMS_SCI_Configurations objects matching the given SiteCode</returns>
    Public Function GetBySite(SiteCode As String) As IEnumerable(Of SMS_SCI_Configuration)
        _Logger.Debug("Called GetBySite for SiteCode {0}.", SiteCode)

        Dim results As New List(Of SMS_SCI_Configuration)

        If String.IsNullOrEmpty(SiteCode) Then
            _Logger.Error("No SiteCode supplied.")
            Throw New ArgumentNullException("SiteCode")
        End If

        Try
            Dim query As String = String.Format("SiteCode = '{0}'", SiteCode.Replace("\", "\\").Replace("'", "\'"))

            results = Me.Find(query)
        Catch ex As Management.ManagementException
            _Logger.Error("Error on GetBySite: {0}", ex.ErrorInformation.Properties("Description"))
        Catch ex As Exception
            _Logger.ErrorException("Exception on GetBySite: " & ex.Message, ex)
            Throw
        End Try
        Return results
    End Function

End Class
