' Plain property holders shaped like WMI status objects, the extended one adding operation and
' provider details.
Imports System.Management

Public Class __NotifyStatus
   Property StatusCode As UInt32
End Class

Public Class __ExtendedStatus
   Inherits __NotifyStatus

   Property Description As String
   Property Operation As String
   Property ParameterInfo As String
   Property ProviderName As String
End Class
