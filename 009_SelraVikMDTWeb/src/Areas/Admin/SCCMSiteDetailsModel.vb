' Holds connection settings for a site: its server with a username and password or integrated
' security, a separate database server and name with their own credentials, plus default and
' version fields.
Imports System.ComponentModel.DataAnnotations

Namespace Areas.Admin

    Public Class SCCMSiteDetailsModel
        Public Property SiteCode As String
        Public Property SiteName As String

        Public Property ServerName As String

        Public Property Username As String

        ''' <summary>
        ''' The Password data type makes MVC editor templates render a masked password input here
        ''' and for DBPassword.
        ''' </summary>
        <DataType(DataType.Password)>
        Public Property Password As String

        Public Property IntegratedSecurity As Boolean

        Public Property DBServer As String

        Public Property DBName As String

        Public Property DBUsername As String

        <DataType(DataType.Password)>
        Public Property DBPassword As String

        Public Property DBIntegratedSecurity As Boolean

        Public Property [Default] As Boolean

        Public Property ProviderVersion As String

        Public Property ApplicationCollectionID As String
    End Class
End Namespace
