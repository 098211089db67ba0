''' <summary>
''' Model class for an AD Site web form.
''' </summary>
''' <remarks></remarks>
Public Class Settings_ADSiteFormModel
    Public Property ID As Integer
    Public Property ADSite As String
    ''' <summary>
    ''' Holds the site name as it was before the edit, next to the new value in ADSite.
    ''' </summary>
    Public Property OldADSite As String
End Class

''' <summary>
''' Model class for an AD Site
''' </summary>
''' <remarks></remarks>
Public Class Settings_ADSiteModel
    Public Property ID As Integer
    Public Property ADSite As String
End Class


''' <summary>
''' Model class to be used by the view to display all AD Sites.
''' </summary>
''' <remarks></remarks>
Public Class Settings_ADSiteListModel
    ''' <summary>
    ''' Flags and identity values read by the view; ADSites is Nothing until assigned.
    ''' </summary>
    Public Property IdentityType As String
    Public Property IdentityID As Integer
    Public Property Modify As Boolean
    Public Property Delete As Boolean
    Public Property Add As Boolean
    Public Property ElementType As String

    Public Property ADSites As IEnumerable(Of Settings_ADSiteModel)
End Class
