' Declares an empty class with no members to share or call.
Imports System.Management

Public Class WMIUtilities
End Class
