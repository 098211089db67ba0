' Gives the web layer access to Active Directory organisational units through an AD.Controller.
' The controller is built either from the stored configuration or from a domain and credentials
' passed in. GetOUs hands back whatever the controller returns.
Imports AD = SelraVik.AD

Public Class ADService

    ''' <summary>
    ''' Created once in either constructor and reused for every lookup, so all calls on an instance
    ''' use the same domain and credentials.
    ''' </summary>
    Private ADContext As AD.Controller
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

    Public Sub New()
        Dim Configuration As SelraVik.MDT.Web.Configuration

        Configuration = Utilities.GetConfiguration

        ADContext = New AD.Controller(Configuration.ADDomain, Configuration.ADUsername, Configuration.ADPassword)
    End Sub

    Public Sub New(ADDomain As String, ADUsername As String, ADPassword As String)
        ADContext = New AD.Controller(ADDomain, ADUsername, ADPassword)
    End Sub

    Public Function GetOUs(Path As String, Optional Levels As Integer = 0) As List(Of AD.OU)
        Dim OUs As New List(Of AD.OU)

        ' Any exception is logged and reported to Elmah rather than thrown, so the caller gets the
        ' empty list created above.
        Try
            OUs = ADContext.GetOUs(Path, Levels)
        Catch ex As Exception
            logger.ErrorException("Exception happened while getting List of OUs from Active Directory.", ex)
            Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
        End Try

        Return OUs
    End Function

End Class
