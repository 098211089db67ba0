''' <summary>
''' IPv4 helpers: an address as a number and the subnets (address/prefix, as Active Directory
''' names them) that can hold an address.
''' </summary>
Public Class IP

    Public Shared Function IPToDecimal(IPAddress As String) As Long
        Dim Parts As String() = IPAddress.Split("."c)
        Return ((CLng(Parts(0)) * 256 + CLng(Parts(1))) * 256 + CLng(Parts(2))) * 256 + CLng(Parts(3))
    End Function

    Private Shared Function DecimalToIP(Value As Long) As String
        Return String.Format("{0}.{1}.{2}.{3}", (Value >> 24) And 255, (Value >> 16) And 255, (Value >> 8) And 255, Value And 255)
    End Function

    ''' <summary>
    ''' Every subnet from /32 down to /1 that holds the address, e.g. 10.1.2.3 gives 10.1.2.3/32,
    ''' 10.1.2.2/31, ... 10.1.0.0/16, ... 0.0.0.0/1.
    ''' </summary>
    Public Function GetPossibleSubnets(IPAddress As String) As List(Of String)
        Dim Result As New List(Of String)
        Dim Address As Long = IPToDecimal(IPAddress)
        For Prefix As Integer = 32 To 1 Step -1
            Dim Mask As Long = (&HFFFFFFFFL << (32 - Prefix)) And &HFFFFFFFFL
            Result.Add(DecimalToIP(Address And Mask) & "/" & Prefix)
        Next
        Return Result
    End Function

End Class
