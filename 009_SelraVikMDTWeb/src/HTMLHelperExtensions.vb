' Formats a stored setting value for display. Free-text settings are shown as they are and
' password settings are masked. List-backed settings have their semicolon-separated stored values
' translated into the list's display texts.
Imports SelraVik.MDT.Model
Imports System.Runtime.CompilerServices
Imports System.Web.Mvc

Public Module HTMLHelperExtensions
    <Extension()> _
    Public Function RenderSettingValue(ByVal Helper As HtmlHelper, _
                                       ByVal Setting As SelraVik.MDT.Model.Settings_Category, _
                                       ByVal Value As String) As String

        Dim strRetVal As String = String.Empty

        If IsNothing(Setting.List) Then
            Dim Type As String = Setting.Type
            If Type = "Password" Then
                If Not String.IsNullOrEmpty(Value) Then
                    ' One asterisk per character, so "abc" shows as "***"; an empty or Nothing
                    ' value stays empty.
                    strRetVal = New String("*"c, Value.Length)
                End If
            Else
                strRetVal = Value
            End If
        Else
            If Not String.IsNullOrEmpty(Value) Then
                'We need to check the individual Entries. 
                Dim values() As String = Value.Split(";")
                ' Output follows the list's order, not the stored order, and both sides are
                ' trimmed before comparing: stored "b; a" with entries a=Alpha and b=Beta gives
                ' "Alpha; Beta".
                For Each ListEntry As ListEntry In Setting.List.ListEntries
                    For Each Entry As String In values
                        If Entry.Trim = ListEntry.Value.Trim Then
                            If strRetVal.Length > 0 Then strRetVal = strRetVal & "; "
                            strRetVal = strRetVal & ListEntry.Text
                        End If
                    Next
                Next
            End If
        End If
        Return strRetVal

    End Function
End Module
