Imports System.Collections.Generic

''' <summary>
''' Location row whose DefaultGateways are filled by GetLocation and GetLocations.
''' </summary>
Public Class LocationIdentity

  Public Property ID As Integer

  Public Property Location As String

  Public Property DefaultGateways As List(Of DefaultGateway)

End Class
