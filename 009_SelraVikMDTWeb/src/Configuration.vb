''' <summary>
''' The site settings as Utilities.GetConfiguration reads them from the application settings and
''' Utilities.SetConfiguration writes them back.
''' </summary>
Public Class Configuration
    Public Property EnhancedSecurity As Boolean

    Public Property MDTDBServer As String
    Public Property MDTDBName As String
    Public Property MDTDBIntegratedSecurity As Boolean
    Public Property MDTDBUser As String
    Public Property MDTDBPassword As String

    Public Property ADDomain As String
    Public Property ADUsername As String
    Public Property ADPassword As String
End Class
