' Holds a machine record's identifying values: an integer ID plus string identifiers.
Imports System

Public Class ComputerIdentity

  Public Property ID As Integer

  Public Property SerialNumber As String

  Public Property AssetTag As String

  Public Property MacAddress As String

  Public Property UUID As String

  Public Property Description As String

  ''' <summary>
  ''' Returns "C" for every instance, Computer included, because it is read-only and not
  ''' overridable.
  ''' </summary>
  Public ReadOnly Property Type As String
    Get
      Return "C"
    End Get
  End Property

End Class
