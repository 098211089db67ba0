' Result types that pair a payload with an integer error code and error text. Two subclasses
' inherit those fields from Result_Base, while Result and Result2 declare them directly alongside
' an XML payload.
Imports System.Xml
Imports System.Xml.Serialization
Imports SelraVik.Deployment.SCCM


Public Class Result_Base

    Public Property ErrorCode() As Integer
    Public Property ErrorText() As String

End Class

Public Class TaskSequenceReferencesInfo_Result
    Inherits Result_Base

    Public Property Result As TaskSequenceReferencesInfo

End Class

Public Class TaskSequenceReferencesInfoList_Result
    Inherits Result_Base

    Public Property Result As List(Of TaskSequenceReferencesInfo)

End Class

Public Class Result

    ''' <summary>
    ''' IsNullable makes XmlSerializer write a Nothing Value as an element marked xsi:nil instead of
    ''' omitting it.
    ''' </summary>
    <XmlElement(IsNullable:=True)>
    Public Property Value() As XmlNode

    Public Property ErrorCode() As Integer
    Public Property ErrorText() As String

End Class

Public Class Result2

    <XmlElement(IsNullable:=True)>
    Public Property Value() As XmlDocument

    Public Property ErrorCode() As Integer
    Public Property ErrorText() As String

End Class
