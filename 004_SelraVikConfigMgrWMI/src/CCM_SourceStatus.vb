' Records one scan result for a single source, as a plain entity whose identity is SourceUniqueId.
Imports System.ComponentModel.DataAnnotations

Public Class CCM_SourceStatus
    <Key>
    Public Property SourceUniqueId As String
    Public Property ScanTime As DateTime
    Public Property SourceVersion As Int32
    Public Property RevisionNumber As Int32
    Public Property Status As String
    Public Property SourceType As Int32
End Class
