Imports System.Management
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.WMI

Public Class SMS_BootImagePackageRepository
    Inherits SMS_BaseRepository(Of SMS_BootImagePackage)

    ''' <summary>
    ''' Creates a new instance of a SMS_BootImagePackageRepository instance.
    ''' </summary>
    ''' <param name="ConnectionManager">SCCM ConnectionManager</param>
    ''' <exception cref="System.ArgumentNullException">Occurs when the supplied parameter 'ConnectionManager' is NULL or Empty</exception>
    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)

        ' ExecuteMethod uses this to build instance paths like "PackageID='ABC00001'".
        _Identifier = "PackageID"
        _SearchProperties = "".Split(","c)

    End Sub

End Class
