''' <summary>
''' A collection rule naming one resource by its class name and ID.
''' </summary>
Public Class SMS_CollectionRuleDirect
    Inherits SMS_CollectionRule

    Public Property ResourceClassName As String

    Public Property ResourceID As Integer
End Class
