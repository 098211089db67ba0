''' <summary>
''' What the overview shows of any identity (computer, location, make/model, role): its ID, its
''' type name and its display name.
''' </summary>
Public Interface IIdentity
    Property ID As Integer
    ReadOnly Property Type As String
    ReadOnly Property Name As String
End Interface
