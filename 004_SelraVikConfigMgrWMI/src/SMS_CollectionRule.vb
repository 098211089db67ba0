''' <summary>
''' Base rule record carrying only a name, which direct and query rules extend.
''' </summary>
Public Class SMS_CollectionRule
    Inherits SMS_BaseClass

    Public Property RuleName As String
End Class
