Namespace Global.SelraVik.Utilities

    Public Class Random
        Private Shared ReadOnly Generator As New System.Random()
        Private Const Chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"

        ''' <summary>A string of the given length of upper-case letters and digits.</summary>
        Public Shared Function RandomString(Length As Integer) As String
            Dim Result As New System.Text.StringBuilder()
            SyncLock Generator
                For i As Integer = 1 To Length
                    Result.Append(Chars(Generator.Next(Chars.Length)))
                Next
            End SyncLock
            Return Result.ToString()
        End Function
    End Class

    ''' <summary>
    ''' Active Directory keeps a GUID as 16 bytes whose first three groups are little-endian,
    ''' while the written form shows them big-endian.
    ''' </summary>
    Public Class GUID
        ''' <summary>
        ''' Reads the 32 hex digits of the value (any braces or dashes dropped) as the 16 bytes
        ''' of a GUID, so the written form turns into the stored byte order and back.
        ''' </summary>
        Public Shared Function ConvertADGuid(Value As String) As System.Guid
            Dim Discarded As Integer
            Return New System.Guid(HexEncoding.GetBytes(Value, Discarded))
        End Function

        ''' <summary>32 hex digits as an LDAP filter value: a backslash before each byte.</summary>
        Public Shared Function EscapeGUID(Value As String) As String
            Dim Result As New System.Text.StringBuilder()
            For i As Integer = 0 To Value.Length - 2 Step 2
                Result.Append("\").Append(Value, i, 2)
            Next
            Return Result.ToString()
        End Function
    End Class

    Public Class HexEncoding
        Public Overloads Shared Function ToString(Bytes As Byte()) As String
            Return BitConverter.ToString(Bytes).Replace("-", "")
        End Function

        ''' <summary>The bytes written by the hex digits of the string; other characters are counted in Discarded.</summary>
        Public Shared Function GetBytes(HexString As String, ByRef Discarded As Integer) As Byte()
            Dim Digits As New System.Text.StringBuilder()
            Discarded = 0
            For Each C As Char In HexString
                If Uri.IsHexDigit(C) Then Digits.Append(C) Else Discarded += 1
            Next
            Dim Result(Digits.Length \ 2 - 1) As Byte
            For i As Integer = 0 To Result.Length - 1
                Result(i) = Convert.ToByte(Digits.ToString(i * 2, 2), 16)
            Next
            Return Result
        End Function
    End Class

End Namespace
