''' <summary>
''' Carries one boot-critical driver record as auto-implemented properties with no logic; the
''' strings start as Nothing and UnsignedDriver starts False until set.
''' </summary>
Public Class BootCriticalDriver
#Region "Properties"
    Public Property BootCriticalContentUniqueID As String
    Public Property BootCriticalINFFile As String
    Public Property BootCriticalHardwareComponent As String
    Public Property BootCriticalID As String
    Public Property UnsignedDriver As Boolean
    Public Property BootCriticalDriverID As String
    Public Property DriverPackageID As String
#End Region
End Class
