' Records one update's scan status, with its per-source results held in the Sources array.
Imports System.ComponentModel.DataAnnotations

Public Class CCM_UpdateStatus
    Public Property Article As String
    Public Property Bulletin As String
    Public Property Language As String
    Public Property RevisionNumber As Int32
    Public Property ScanTime As DateTime
    Public Property Sources As CCM_SourceStatus()
    Public Property SourceType As Int32
    Public Property SourceUniqueID As String
    Public Property SourceVersion As Int32
    Public Property Status As String
    Public Property Title As String
    ''' <summary>
    ''' The key is UniqueID, not SourceUniqueID, so two records with the same SourceUniqueID can
    ''' still be different entities.
    ''' </summary>
    <Key>
    Public Property UniqueID As String

End Class
