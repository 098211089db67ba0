Imports System

''' <summary>
''' Task sequence record with its collection and advertisement IDs. GetSCCMTaskSequences(True)
''' leaves out the records whose Enabled is False.
''' </summary>
Public Class SCCMTaskSequence

  Public Property SCCMTaskSequenceID As Integer

  Public Property TaskSequenceID As String

  Public Property Name As String

  Public Property Description As String

  Public Property CollectionID As String

  Public Property AdvertisementID As String

  Public Property Enabled As Boolean

End Class
