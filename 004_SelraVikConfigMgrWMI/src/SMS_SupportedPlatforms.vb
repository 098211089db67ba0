' Plain auto-property record of one supported platform on SMS_BaseClass, with no logic of its own.
Imports System.ComponentModel.DataAnnotations

Public Class SMS_SupportedPlatforms
    Inherits SMS_BaseClass

    Public Property Condition() As String
    Public Property DisplayText() As String

    ''' <summary>
    ''' These four KeyAttribute properties together form the composite key.
    ''' </summary>
    <KeyAttribute()> _
    Public Property OSName() As String

    <KeyAttribute()> _
    Public Property OSMinVersion() As String

    <KeyAttribute()> _
    Public Property OSMaxVersion() As String

    <KeyAttribute()> _
    Public Property OSPlatform() As String

    Public Property ResourceDll() As String
    Public Property StringId() As Integer

End Class
