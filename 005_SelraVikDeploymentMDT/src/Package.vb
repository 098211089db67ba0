Imports System

''' <summary>
''' Package row with its database ID and name, e.g. "LAB00001:Install".
''' </summary>
Public Class Package

  Public Property ID As Integer

  Public Property Name As String

End Class
