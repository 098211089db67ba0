''' <summary>
''' Describes a boot image package on top of the shared package base. It adds the processor
''' architecture and image path, plus several image and driver fields that carry the Lazy attribute.
''' </summary>
Public Class SMS_BootImagePackage
    Inherits SMS_PackageBaseClass

    ''' <summary>
    ''' Version attributes in deployment images and as supplemental drivers.
    ''' </summary>
    Public Enum enuArchitecture
        ''' <summary>
        ''' Members take the implicit values 0, 1 and 2 in declaration order, so reordering them
        ''' changes the numbers stored for Architecture.
        ''' </summary>
        x86
        ia64
        x64
    End Enum

    Public Property Architecture As enuArchitecture


    <Lazy()>
    Public Property BackgroundBitmapPath As String


    <Lazy()>
    Public Property ContextID As String

    <Lazy()>
    Public Property EnableLabShell As Boolean


    <Lazy()>
    Public Property ImageDiskLayout As String


    <Lazy()>
    Public Property ImageIndex As Integer

    Public Property ImagePath As String


    <Lazy()>
    Public Property ImageProperty As String


    <Lazy()>
    Public Property ReferencedDrivers As SMS_Driver_Details()

End Class
