''' <summary>
''' Holds one role with an optional parent ID, a level and a nested Roles list, so instances can
''' form a tree.
''' </summary>
Public Class RoleHierarchyModel
    Public Property RoleID As Integer
    Public Property RoleName As String
    Public Property ParentRoleID As System.Nullable(Of Integer)
    Public Property Level As Integer
    Public Property Roles As List(Of RoleHierarchyModel)

End Class
