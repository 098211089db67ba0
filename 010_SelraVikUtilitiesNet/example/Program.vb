Imports SelraVik.Utilities.Net

' Checks the MAC address given on the command line with ConvertMAC and FormatMAC.
Module Program
    Sub Main(args As String())
        Dim address = args(0)
        Dim valid = New MAC().ConvertMAC(address)
        Console.WriteLine("ConvertMAC: {0} -> {1}", valid, address)
        Console.WriteLine("FormatMAC: ""{0}""", MAC.FormatMAC(args(0)))
    End Sub
End Module
