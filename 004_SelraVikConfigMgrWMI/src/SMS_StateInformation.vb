' Describes a state-information row whose key is StateID and TopicType together.
#Region "Imports"

Imports SelraVik.WMI
Imports System.ComponentModel.DataAnnotations

#End Region

Public Class SMS_StateInformation
    Inherits SMS_BaseClass

    Public Property StateDescription As String
    <Key> Public Property StateID As Int32
    Public Property StateName As String
    <Key> Public Property TopicType As Int32

End Class
