' Describes a stored query as a property bag derived from SMS_BaseClass, keyed by QueryID alone
' and holding its Expression text and target class name.
Imports SelraVik.ConfigMgr.WMI.Core
Imports System.ComponentModel.DataAnnotations

Public Class SMS_Query
    Inherits SMS_BaseClass

    Public Property Comments As String
    Public Property Expression As String
    Public Property LimitToCollectionID As String
    Public Property Name As String
    <Key()> _
    Public Property QueryID As String
    Public Property TargetClassName As String

End Class
