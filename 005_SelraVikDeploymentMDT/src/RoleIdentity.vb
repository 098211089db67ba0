Imports System

''' <summary>
''' Role row with its database ID and name; ID 0 when missing.
''' </summary>
Public Class RoleIdentity

  Public Property ID As Integer

  Public Property Role As String

End Class
