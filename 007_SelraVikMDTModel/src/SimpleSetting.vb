''' <summary>
''' Holds one setting's name and its value as text.
''' </summary>
Public Class SimpleSetting
    Public Property Name As String
    Public Property Value As String
End Class
