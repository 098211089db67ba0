''' <summary>
''' Result class for SMS_TaskSequence.LoadFromXML
''' </summary>
''' <remarks></remarks>
Public Class SMS_LoadFromXMLResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Loaded SMS_TaskSequence object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SMS_TaskSequence As SMS_TaskSequence

#End Region
End Class
