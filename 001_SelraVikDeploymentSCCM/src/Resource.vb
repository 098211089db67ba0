''' <summary>
''' SMS_R_SYSTEM WMI Class
''' </summary>
Public Class Resource
    Public Property ADSiteName() As String

    Public Property Name() As String

    Public Property NetbiosName() As String

    ''' <summary>
    ''' Defaults to False when unassigned, so an unset object reads as not obsolete.
    ''' </summary>
    Public Property Obsolete() As Boolean

    Public Property OperatingSystemNameandVersion() As String

    ''' <summary>
    ''' An Integer, unlike the other identifiers here; it defaults to 0 if never set.
    ''' </summary>
    Public Property ResourceID() As Integer

    Public Property SMSUniqueIdentifier() As String

    Public Property SMSAssignedSite() As String
End Class
