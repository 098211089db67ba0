Imports System.Xml.Serialization
Imports SelraVik.Deployment.SCCM
Imports SelraVik.Deployment.WebService

' Writes a task sequence reference result, and a Result without a Value, as XML.
Module Program
    ''' <summary>
    ''' A first command-line argument, when given, replaces the default package ID.
    ''' </summary>
    Sub Main(args As String())
        Dim info As New TaskSequenceReferencesInfo With {.PackageID = If(args.Length > 0, args(0), "LAB00010"),
            .ReferencePackageID = "LAB00002", .ReferencePackageType = TaskSequenceReferencesInfo.PackageType.PKG_TYPE_BOOTIMAGE}
        Dim result As New TaskSequenceReferencesInfo_Result With {.Result = info}
        ' The info is wrapped so that it appears as the Result element of the output document.
        Call New XmlSerializer(GetType(TaskSequenceReferencesInfo_Result)).Serialize(Console.Out, result)
        Console.WriteLine()
        ' No Value is set here, so Value comes out marked xsi:nil.
        Call New XmlSerializer(GetType(Result)).Serialize(Console.Out, New Result With {.ErrorCode = 2, .ErrorText = "not found"})
        Console.WriteLine()
    End Sub
End Module
