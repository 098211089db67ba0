''' <summary>
''' Result class for SMS_CollectionQueryService.AddMembershipRule
''' </summary>
''' <remarks></remarks>
Public Class SMS_AddMembershipRuleResult
    Inherits SMS_BaseResult

#Region "Constructors"
    ''' <summary>
    ''' Standard Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' Adds no setup of its own; QueryID keeps its default of 0 until a caller or a conversion
        ' sets it.
        MyBase.New()
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' ID of MembershipRule
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property QueryID() As Integer
#End Region
End Class
