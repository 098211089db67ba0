' Holds one policy record whose identity is the combination of all six properties, each marked as
' part of a composite key.
Imports System.ComponentModel.DataAnnotations

Public Class CCM_Policy
    <Key>
    Public Property PolicyID As String

    <Key> Public Property PolicyInstanceID As String

    <Key> Public Property PolicyPrecedence As Integer

    <Key> Public Property PolicyRuleID As String

    <Key> Public Property PolicySource As String

    <Key> Public Property PolicyVersion As String
End Class
