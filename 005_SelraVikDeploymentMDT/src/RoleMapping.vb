Imports System

''' <summary>
''' Links a role, by ID and name, to one ARPName.
''' </summary>
Public Class RoleMapping

  Public Property ID As Integer

  Public Property Role As String

  Public Property ARPName As String

End Class
