Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel.DataAnnotations
Imports System.Management
Imports SelraVik.WMI


''' <summary>
''' Provides data access to SMS_SystemResourceList WMI class
''' </summary>
''' <remarks></remarks>
Public Class SMS_SystemResourceListRepository
    Inherits SMS_BaseRepository(Of SMS_SystemResourceList)

#Region "Constructors"
    ''' <summary>
    ''' Ctor of the SMS_SystemResourceListRepository class
    ''' </summary>
    ''' <param name="ConnectionManager"></param>
    ''' <remarks></remarks>
    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
        ' Runs after the base constructor, so any _SearchProperties value set there is
        ' overwritten. The split yields six names with no spaces, so none need trimming.
        _SearchProperties = "NALPath,ResourceType,RoleName,ServerName,ServerRemoteName,SiteCode".Split(CChar(","))
    End Sub
#End Region
End Class
