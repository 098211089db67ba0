''' <summary>
''' Carries advertisement data in String properties with no validation; each value stays Nothing
''' until assigned.
''' </summary>
Public Class Advertisement
#Region "Properties"
    Public Property AdvertisementID As String
    Public Property AdvertisementName As String
    Public Property PackageID As String
    Public Property CollectionID As String
    Public Property Comment As String
#End Region
End Class
