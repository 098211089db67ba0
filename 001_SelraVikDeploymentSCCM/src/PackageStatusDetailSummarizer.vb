''' <summary>
''' SMS_PackageStatusElementDetailSummarizer WMI Class
''' </summary>
Public Class PackageStatusDetailSummarizer
    ''' <summary>
    ''' The Integer counts default to 0 when unassigned, so a zero cannot be told apart from a count
    ''' never set.
    ''' </summary>
    Public Property Failed() As Integer

    Public Property Installed() As Integer

    Public Property Name() As String

    Public Property PackageID() As String

    Public Property Retrying() As Integer

    Public Property SiteCode() As String

    Public Property SiteName() As String

    Public Property SourceVersion() As String

    ''' <summary>
    ''' Holds DateTime.MinValue if never assigned.
    ''' </summary>
    Public Property SummaryDate() As DateTime

    Public Property Targeted() As Integer

End Class
