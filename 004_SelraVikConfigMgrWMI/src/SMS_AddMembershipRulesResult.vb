''' <summary>
''' Result class for SMS_CollectionQueryService.AddMembershipRules
''' </summary>
''' <remarks></remarks>
Public Class SMS_AddMembershipRulesResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' List of IDs of MembershipRules
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property QueryIDs() As Integer()
#End Region
End Class
