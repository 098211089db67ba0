Imports System.ComponentModel.DataAnnotations

''' <summary>
''' The Win32_Client_Reg_MultiString_List class is a WMI configuration class that stores configuration item information discovered in Configuration Manager baselines.
''' </summary>
Public Class SMS_Client_Reg_MultiString_List

    ''' <summary>
    ''' This class does not inherit SMS_BaseClass, so Keys and HasLazy are not available on it.
    ''' </summary>
    <Key>
    Public Property ItemType As String

    Public Property ValueName As String

    Public Property KeyPath As String

    Public Property ValueStrings As String()

End Class
