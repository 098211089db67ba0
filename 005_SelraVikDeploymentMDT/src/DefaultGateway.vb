Imports System

''' <summary>
''' Pairs one default gateway address with its location's ID.
''' </summary>
Public Class DefaultGateway

  Public Property LocationID As Integer

  Public Property DefaultGateway As String

End Class
