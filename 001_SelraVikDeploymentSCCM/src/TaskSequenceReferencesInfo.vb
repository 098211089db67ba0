''' <summary>
''' TaskSequenceReferencesInfo WMI Class
''' </summary>
Public Class TaskSequenceReferencesInfo
    ''' <summary>
    ''' package type enumeration
    ''' </summary>
    Public Enum PackageType As Integer
        PKG_TYPE_REGULAR = 0
        PKG_TYPE_DRIVER = 3
        PKG_TYPE_TASK_SEQUENCE = 4
        PKG_TYPE_SWUPDATES = 5
        ''' <summary>
        ''' The values are not contiguous: 1 and 2 are unused and the image kinds start at 257, so
        ''' an Integer converted to this type can hold a value with no named member.
        ''' </summary>
        PKG_TYPE_IMAGE = 257
        PKG_TYPE_BOOTIMAGE = 258
        PKG_TYPE_OSINSTALLIMAGE = 259
    End Enum

    Public Property PackageID() As String

    Public Property Programname() As String

    Public Property ReferenceDescription() As String

    Public Property ReferenceName() As String

    Public Property ReferencePackageID() As String

    ''' <summary>
    ''' Defaults to PKG_TYPE_REGULAR, whose value is 0, when never assigned.
    ''' </summary>
    Public Property ReferencePackageType() As PackageType

    Public Property ReferenceProgramName() As String

    Public Property ReferenceVersion() As String

End Class
