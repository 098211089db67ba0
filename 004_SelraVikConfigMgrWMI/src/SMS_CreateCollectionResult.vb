''' <summary>
''' Result class for SMS_Collection.CreateCollection
''' </summary>
''' <remarks></remarks>
Public Class SMS_CreateCollectionResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Created SMS_Collection
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SMS_Collection As SMS_Collection
#End Region
End Class
