Imports SelraVik.WMI
''' <summary>
''' Provides data access to SMS_Supported_Platforms WMI class within ConfigMgr
''' </summary>
''' <remarks></remarks>
Public Class SMS_SupportedPlatformsRepository
    Inherits SMS_BaseRepository(Of SMS_SupportedPlatforms)

#Region "Constructors"
    ''' <summary>
    ''' Ctor of the SMS_SupportedPlatformsRepository class
    ''' </summary>
    ''' <param name="ConnectionManager"></param>
    ''' <remarks></remarks>
    Public Sub New(ConnectionManager As ConnectionManager)
        ' Adds nothing beyond the base repository; all access to SMS_Supported_Platforms uses the
        ' inherited behaviour unchanged.
        MyBase.New(ConnectionManager)
    End Sub
#End Region

End Class
