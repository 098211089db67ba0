''' <summary>
''' One entry of an identity's ordered settings list (an application, administrator, package or
''' role), kept by identity ID, identity type and sequence.
''' </summary>
Public Interface ISettings_Element
    Property ID As Integer
    Property Sequence As Integer
    Property Type As String
    ReadOnly Property ElementType As String
End Interface

Public Interface ISettings_ElementList
    Property Elements As IEnumerable(Of ISettings_Element)
End Interface
