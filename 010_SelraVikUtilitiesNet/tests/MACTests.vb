Imports SelraVik.Utilities.Net
Imports Xunit

Public Class MACTests

    <Fact>
    Public Sub ConvertMAC_RewritesEachKnownFormatInPlace()
        ' One MAC serves every case. ConvertMAC rewrites its argument in place to the colon form
        ' and returns True.
        Dim mac As New MAC
        ' The three inputs are bare hex digits, dotted groups of four, and dash-separated pairs.
        ' Lower-case hex comes back in upper case.
        For Each pair In {({"001122aabbcc", "00:11:22:AA:BB:CC"}), ({"0011.22aa.bbcc", "00:11:22:AA:BB:CC"}), ({"00-11-22-aa-bb-cc", "00:11:22:AA:BB:CC"})}
            Dim value = pair(0)
            Assert.True(mac.ConvertMAC(value))
            Assert.Equal(pair(1), value)
        Next
    End Sub

    <Fact>
    Public Sub ConvertMAC_RefusesMalformedAddresses()
        Dim mac As New MAC
        Dim badHex = "00:11:22:33:44:GG"
        ' A non-hex pair makes the whole address fail.
        Assert.False(mac.ConvertMAC(badHex))
        Dim tooShort = "00:11:22"
        Assert.False(mac.ConvertMAC(tooShort))
        ' On failure the text is left exactly as given.
        Assert.Equal("00:11:22", tooShort)
    End Sub

    <Fact>
    Public Sub FormatMAC_ReturnsTheUnifiedFormOrEmpty()
        Assert.Equal("00:11:22:AA:BB:CC", MAC.FormatMAC("0011.22aa.bbcc"))
        Assert.Equal("00:11:22:AA:BB:CC", MAC.FormatMAC("00-11-22-aa-bb-cc"))
        ' FormatMAC signals a short or non-hex input with an empty string instead of False.
        Assert.Equal("", MAC.FormatMAC("0011"))
        Assert.Equal("", MAC.FormatMAC("zz1122aabbcc"))
    End Sub

End Class
