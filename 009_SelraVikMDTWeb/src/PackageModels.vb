' Defines view models for the packages attached to an identity: an entry that implements
' ISettings_Element with the fixed ElementType "Settings_Package", a list of these entries under
' an identity type and ID, and a form for replacing one package. The form derives a readable
' identity type from its one-letter Type code and requires the new package value.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.MDT.Model
Imports System.Web.Mvc
Imports SelraVik.Web

''' <summary>
''' A package in an identity's list of packages, incl. its sequence.
''' </summary>
Public Class Settings_PackageModel
    Implements ISettings_Element

    Public Property ID As Integer Implements ISettings_Element.ID
    Public Property Sequence As Integer Implements ISettings_Element.Sequence
    Public Property [Type] As String Implements ISettings_Element.Type
    Public Property Value As String

    Public ReadOnly Property ElementType As String Implements ISettings_Element.ElementType
        Get
            Return "Settings_Package"
        End Get
    End Property
End Class

Public Class Settings_PackageListModel

    Public Property IdentityType As String
    Public Property IdentityID As Integer

    Public Property Packages As List(Of Settings_PackageModel)

End Class

Public Class Settings_PackageFormModel

    Public Property ID As Integer
    Public Property Sequence As Integer
    Public Property Type As String

    ''' <summary>
    ''' Computed from Type on every read and never stored. For example, Type "L" returns "Location"
    ''' and "M" returns "MakeModel". Any value other than "C", "L", "M" or "R", including Nothing,
    ''' falls to Case Else and returns an empty string.
    ''' </summary>
    <ScaffoldColumn(False)>
    Public ReadOnly Property IdentityType As String
        Get
            Select Case Type
                Case "C"
                    Return "Computer"
                Case "L"
                    Return "Location"
                Case "M"
                    Return "MakeModel"
                Case "R"
                    Return "Role"
                Case Else
                    Return ""
            End Select
        End Get
    End Property


    <LocalizedDisplayName("OldPackage", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property OldPackage As String

    ''' <summary>
    ''' Required rejects a posted form that has no new package value.
    ''' </summary>
    <LocalizedDisplayName("NewPackage", NameResourceType:=GetType(MyRes.MDTResources))>
    <Required()>
    Public Property Package As String
End Class
