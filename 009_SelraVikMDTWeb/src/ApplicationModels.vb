' Defines view models for the applications attached to an identity: an entry with ID, sequence,
' type code and value, a list grouping entries under an identity type and ID, a catalog entry of
' ID and name, and a form for replacing one entry. The form pairs the previous application with a
' required new one and takes its labels from MDTResources.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.MDT.Model
Imports System.Web.Mvc
Imports SelraVik.Web

''' <summary>
''' An application in an identity's list of applications, incl. its sequence.
''' </summary>
Public Class Settings_ApplicationModel
    Implements ISettings_Element

    Public Property ID As Integer Implements ISettings_Element.ID
    Public Property Sequence As Integer Implements ISettings_Element.Sequence
    Public Property [Type] As String Implements ISettings_Element.Type
    Public Property Value As String

    ''' <summary>
    ''' A fixed string per class, so code holding only an ISettings_Element can tell applications
    ''' apart from the package and role entries.
    ''' </summary>
    Public ReadOnly Property ElementType As String Implements ISettings_Element.ElementType
        Get
            Return "Settings_Application"
        End Get
    End Property
End Class

''' <summary>
''' An application found in the application catalog or in a site's database.
''' </summary>
Public Class ApplicationListModel
    Public Property ApplicationID As String
    Public Property ApplicationName As String
End Class

Public Class Settings_ApplicationListModel

    Public Property IdentityType As String
    Public Property IdentityID As Integer

    Public Property Applications As List(Of Settings_ApplicationModel)

End Class

Public Class Settings_ApplicationFormModel

    Public Property ID As Integer
    Public Property Sequence As Integer
    Public Property Type As String


    <LocalizedDisplayName("OldApplication", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property OldApplication As String

    ''' <summary>
    ''' Required fails model validation when no new application is posted, while OldApplication is
    ''' not validated.
    ''' </summary>
    <LocalizedDisplayName("NewApplication", NameResourceType:=GetType(MyRes.MDTResources))>
    <Required()>
    Public Property Application As String

    ''' <summary>
    ''' ScaffoldColumn(False) keeps this property out of scaffolded editor and display templates.
    ''' </summary>
    <ScaffoldColumn(False)>
    Public Property ApplicationID As String
End Class
