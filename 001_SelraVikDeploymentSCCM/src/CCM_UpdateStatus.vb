''' <summary>
''' Carries one update status record in auto-implemented properties with no logic. Until assigned,
''' the strings default to Nothing, the Integer fields to 0, and ScanTime to DateTime.MinValue.
''' </summary>
Public Class CCM_UpdateStatus
#Region "Properties"

    Public Property Article As String
    Public Property Bulletin As String
    Public Property Language As String
    Public Property RevisionNumber As Integer
    Public Property ScanTime As DateTime
    Public Property SourceType As Integer
    Public Property SourceUniqueID As String
    Public Property SourceVersion As Integer
    Public Property Status As String
    Public Property Title As String
    Public Property UniqueID As String
#End Region
End Class
