' Keeps the default gateway values linked to a location and maps stored rows to
' Settings_GatewayModel objects. One Settings_GatewayRepository serves every call. Rows are found
' by location ID plus gateway text, so Edit removes the old value and then adds the new one.
Imports System.Linq
Imports System.Web
Imports SelraVik.MDT.Model

Public Class Settings_GatewayService

    Private _Settings_GatewayRepository As Settings_GatewayRepository

    Public Sub New()
        Dim ConnectionString As String = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _Settings_GatewayRepository = New Settings_GatewayRepository(ConnectionString)
    End Sub

    Public Sub New(ByVal Settings_GatewayRepository As Settings_GatewayRepository)
        _Settings_GatewayRepository = Settings_GatewayRepository
    End Sub

    Public Function GetList(ByVal LocationID As Integer) As IQueryable(Of Settings_GatewayModel)

        Dim Settings_Gateways As IQueryable(Of LocationIdentity_DefaultGateway) = _Settings_GatewayRepository.Get(LocationID)
        ' Each row's ID is the location ID, because Add stores it there. The projection runs only
        ' when the caller enumerates it.
        Dim Settings_GatewayList As IQueryable(Of Settings_GatewayModel) = Settings_Gateways.Select(Function(a) New Settings_GatewayModel With {.ID = a.ID, _
                                          .DefaultGateway = a.DefaultGateway})

        Return Settings_GatewayList
    End Function


    Public Function [Get](ByVal LocationID As Integer, ByVal DefaultGateway As String) As Settings_GatewayModel
        Dim Settings_Gateway As LocationIdentity_DefaultGateway = _Settings_GatewayRepository.Get(LocationID, DefaultGateway)
        Dim Settings_GatewayModel As New Settings_GatewayModel
        Settings_GatewayModel.ID = Settings_Gateway.ID
        Settings_GatewayModel.DefaultGateway = Settings_Gateway.DefaultGateway

        Return Settings_GatewayModel
    End Function


    Public Function Add(ByVal LocationID As Integer, ByVal DefaultGateway As String) As Settings_GatewayModel
        Dim Settings_GatewayEntry As LocationIdentity_DefaultGateway
        Dim Settings_GatewayModel As New Settings_GatewayModel

        ' The row goes to the repository without first checking for an existing pair, unlike Add
        ' in the AD site service.
        Settings_GatewayEntry = New LocationIdentity_DefaultGateway With {.ID = LocationID, .DefaultGateway = DefaultGateway}
        Settings_GatewayEntry = _Settings_GatewayRepository.Add(Settings_GatewayEntry)
        ' The model is filled from the entry the repository returns, not from the arguments.
        Settings_GatewayModel.ID = Settings_GatewayEntry.ID
        Settings_GatewayModel.DefaultGateway = Settings_GatewayEntry.DefaultGateway

        Return Settings_GatewayModel

    End Function


    Public Function Edit(ByVal LocationID As Integer, ByVal OldGateway As String, ByVal NewGateway As String) As Settings_GatewayModel
        ' Both values must be non-empty. Otherwise no row is deleted or added.
        If Not OldGateway = "" AndAlso Not NewGateway = "" Then
            ' The old value is deleted before the new one is added. For location 3, editing "A" to
            ' "B" leaves only the pair 3 and "B".
            Me.Delete(LocationID, OldGateway)
            Return Me.Add(LocationID, NewGateway)
        End If
    End Function


    Public Function Delete(ByVal LocationID As Integer, ByVal DefaultGateway As String) As Boolean
        Dim Deleted As Boolean = False

        ' The result is the repository's own report of whether a row was removed.
        Deleted = _Settings_GatewayRepository.Delete(LocationID, DefaultGateway)

        Return Deleted
    End Function
End Class
