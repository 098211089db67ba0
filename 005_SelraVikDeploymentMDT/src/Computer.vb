' Adds lists of administrators, applications, packages and roles to the identity record; each
' stays Nothing until assigned.
Imports System.Collections.Generic

Public Class Computer
  Inherits ComputerIdentity

  Public Property Administrators As List(Of String)

  Public Property Applications As List(Of String)

  Public Property Packages As List(Of Package)

  Public Property Roles As List(Of RoleIdentity)

End Class
