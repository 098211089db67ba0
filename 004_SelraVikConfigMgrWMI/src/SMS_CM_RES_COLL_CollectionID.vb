''' <summary>
''' Extends the shared collection member record, keyed by the inherited ResourceID, with the client
''' type and activity, approval, block and decommission state.
''' </summary>
Public Class SMS_CM_RES_COLL_CollectionID
    Inherits SMS_CollectionMember

    Public Enum enuClientType
        Advanced = 1
        Device = 3
    End Enum

    Public Property ClientType As enuClientType


    Public Property IsActive As Boolean

    Public Property IsAlwaysInternet As Boolean

    ''' <summary>
    ''' IsApproved is an Integer, unlike the Boolean flags beside it, so it can hold more than two
    ''' states.
    ''' </summary>
    Public Property IsApproved As Integer


    Public Property IsBlocked As Boolean


    Public Property IsDecommissioned As Boolean


    Public Property IsInternetEnabled As Boolean


    Public Property IsObsolete As Boolean

End Class
