' Plain data holder describing one setting's category, column, order, label, type and list link,
' with no validation or display attributes.
Namespace Areas.Admin

    Public Class SettingDetailsModel
        Public Property CategoryID As Integer
        Public Property Column_Name As String
        Public Property Sequence As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property [ReadOnly] As Boolean
        Public Property Type As String
        Public Property ListID As Integer
    End Class
End Namespace
