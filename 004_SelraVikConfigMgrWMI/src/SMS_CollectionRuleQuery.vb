''' <summary>
''' A collection rule built from a query expression and ID, with a limiting collection ID.
''' </summary>
Public Class SMS_CollectionRuleQuery
    Inherits SMS_CollectionRule

    Public Property LimitToCollectionID As String

    Public Property QueryExpression As String

    Public Property QueryID As Integer

End Class
