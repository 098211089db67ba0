' Holds the base site-control item. FileType, ItemName, ItemType and SiteCode together form the
' key that every derived SMS_SCI class inherits.
#Region "Imports"

Imports SelraVik.WMI
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

#End Region

Public MustInherit Class SMS_SiteControlItem
    Inherits SMS_BaseClass

    Public Enum enuFileType
        EMPTY
        ACTUAL
        PROPOSED
        TRANSACTIONS
        LOCAL_TRANSACTIONS
        ''' <summary>
        ''' An identifier cannot begin with a digit, so the Description carries the text "1XSTYLE".
        ''' </summary>
        <Description("1XSTYLE")> XSTYLE
    End Enum

    <Key> Public Property FileType As enuFileType
    <Key> Public Property ItemName As String
    <Key> Public Property ItemType As String
    <Key> Public Property SiteCode As String

End Class
