Imports SelraVik.WMI
''' <summary>
''' Provides data access to SMS_TaskSequencePackage WMI class
''' </summary>
''' <remarks></remarks>
Public Class SMS_TaskSequencePackageRepository
    Inherits SMS_BaseRepository(Of SMS_TaskSequencePackage)

#Region "Constructors"
    ''' <summary>
    ''' Ctor of the SMS_TaskSequencePackageRepository.class
    ''' </summary>
    ''' <param name="ConnectionManager"></param>
    ''' <remarks></remarks>
    Public Sub New(ConnectionManager As ConnectionManager)
        ' Adds nothing beyond the base repository; all access to SMS_TaskSequencePackage uses the
        ' inherited behaviour unchanged.
        MyBase.New(ConnectionManager)
    End Sub
#End Region

End Class
