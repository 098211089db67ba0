' Holds default-gateway data for an identity: one gateway, a list of gateways with flags for add,
' modify and delete, and a form pairing the old value with the new one.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.MDT.Model
Imports System.Web.Mvc
Imports SelraVik.Web

Public Class Settings_GatewayModel

    Public Property ID As Integer

    Public Property DefaultGateway As String

End Class

Public Class Settings_GatwayListModel

    Public Property IdentityType As String
    Public Property IdentityID As Integer

    Public Property Modify As Boolean
    Public Property Delete As Boolean
    Public Property Add As Boolean

    Public Property ElementType As String

    Public Property Gateways As IEnumerable(Of Settings_GatewayModel)
End Class

Public Class Settings_GatewayFormModel

    Public Property ID As Integer

    ''' <summary>
    ''' Keeps the value being replaced next to DefaultGateway in the same form.
    ''' </summary>
    Public Property OldDefaultGateway As String

    Public Property DefaultGateway As String

End Class
