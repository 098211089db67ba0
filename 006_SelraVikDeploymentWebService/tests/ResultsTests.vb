Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports SelraVik.Deployment.SCCM
Imports SelraVik.Deployment.WebService
Imports Xunit

Public Class ResultsTests

    ''' <summary>
    ''' Serializes with the declared type T and parses the text back into a DOM. Tests can then
    ''' query elements and attributes by path instead of comparing raw XML, which would depend on
    ''' the declaration and namespace attributes the serializer adds.
    ''' </summary>
    Private Shared Function ToXml(Of T)(value As T) As XmlDocument
        Dim writer As New StringWriter
        Dim serializer As New XmlSerializer(GetType(T))
        serializer.Serialize(writer, value)
        Dim doc As New XmlDocument
        doc.LoadXml(writer.ToString)
        Return doc
    End Function

    <Fact>
    Public Sub TaskSequenceReferencesInfoResult_WritesTheReferenceAndTheErrorFields()
        Dim info As New TaskSequenceReferencesInfo With {.PackageID = "LAB00010", .ReferencePackageID = "LAB00002",
            .ReferencePackageType = TaskSequenceReferencesInfo.PackageType.PKG_TYPE_BOOTIMAGE}
        ' The error fields are set alongside Result to show that they are written as its siblings
        ' under the root, and that the enum is written as its member name.
        Dim doc = ToXml(New TaskSequenceReferencesInfo_Result With {.Result = info, .ErrorCode = 5, .ErrorText = "denied"})

        Dim root = doc.DocumentElement
        Assert.Equal("TaskSequenceReferencesInfo_Result", root.Name)
        Assert.Equal("LAB00002", root.SelectSingleNode("Result/ReferencePackageID").InnerText)
        Assert.Equal("PKG_TYPE_BOOTIMAGE", root.SelectSingleNode("Result/ReferencePackageType").InnerText)
        Assert.Equal("5", root.SelectSingleNode("ErrorCode").InnerText)
        Assert.Equal("denied", root.SelectSingleNode("ErrorText").InnerText)
    End Sub

    <Fact>
    Public Sub Result_WithoutValue_WritesValueAsXsiNil()
        ' Result and Result2 must both write an unset Value as an element with xsi:nil set to
        ' true, rather than leaving it out.
        For Each doc In {ToXml(New Result With {.ErrorCode = 1}), ToXml(New Result2 With {.ErrorCode = 1})}
            Dim value = CType(doc.DocumentElement.SelectSingleNode("Value"), XmlElement)
            Assert.NotNull(value)
            Assert.Equal("true", value.GetAttribute("nil", "http://www.w3.org/2001/XMLSchema-instance"))
        Next
    End Sub

    <Fact>
    Public Sub Result_WithValue_WritesTheNodeInsideValue()
        Dim content As New XmlDocument
        content.LoadXml("<Computer Name=""PC1"" />")
        ' An XmlElement given as Value is written as a child of the Value element, and keeps its
        ' attributes.
        Dim doc = ToXml(New Result With {.Value = content.DocumentElement})
        Assert.Equal("PC1", CType(doc.DocumentElement.SelectSingleNode("Value/Computer"), XmlElement).GetAttribute("Name"))
    End Sub

End Class
