''' <summary>
''' SMS_TaskSequencePackage WMI Class
''' </summary>
Public Class TaskSequence

    Public Enum TSType As Byte
        Standard = 1
        OSDeployment = 2
    End Enum

    Public Property PackageID As String
    Public Property Description As String
    ''' <summary>
    ''' Defaults to 0, which matches neither enum member, if never assigned.
    ''' </summary>
    Public Property Type As TSType


End Class
