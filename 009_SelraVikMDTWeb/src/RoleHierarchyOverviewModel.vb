Imports SelraVik.MDT.Model

''' <summary>
''' Model class to display an Roles.
''' </summary>
''' <remarks></remarks>
Public Class RoleHierarchyOverviewModel

    Public Property RoleID As Integer
    Public Property Rolename As String
    ''' <summary>
    ''' Not initialized here, so it stays Nothing until assigned.
    ''' </summary>
    Public Property Roles As List(Of RoleHierarchyModel)


End Class
