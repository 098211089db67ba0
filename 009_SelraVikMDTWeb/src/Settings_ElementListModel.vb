''' <summary>
''' A generic list of settings elements for an identity, exposed through ISettings_ElementList and
''' carrying add, modify and delete flags plus an element type.
''' </summary>
Public Class Settings_ElementListModel
    Implements ISettings_ElementList

    Public Property IdentityType As String
    Public Property IdentityID As Integer

    Public Property Modify As Boolean
    Public Property Delete As Boolean
    Public Property Add As Boolean

    Public Property ElementType As String

    Public Property Elements As IEnumerable(Of ISettings_Element) Implements ISettings_ElementList.Elements
End Class
