' Describes a file-definition site-control item carrying originating and target sites, a serial
' number and a comment.
Imports System.Management
Imports SelraVik.WMI

Public Class SMS_SCI_FileDefinition
    Inherits SMS_SiteControlItem

    Public Property Comment As String
    Public Property OriginatingSite As String
    Public Property SerialNumber As Int32
    Public Property TargetSite As String

End Class
