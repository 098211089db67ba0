''' <summary>
''' Result class for SMS_Collection.GetAdvertisements
''' </summary>
''' <remarks></remarks>
Public Class SMS_GetAdvertisementsResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' List of Advertisement IDs
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property AdvertisementIDs() As String()
#End Region
End Class
