Imports System

''' <summary>
''' Make and model row; a missing row leaves ID 0.
''' </summary>
Public Class MakeModelIdentity

  Public Property ID As Integer

  Public Property Make As String

  Public Property Model As String

End Class
