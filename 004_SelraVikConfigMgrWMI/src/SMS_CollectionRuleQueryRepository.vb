Imports SelraVik.WMI

''' <summary>
''' Checks a WQL membership query by calling the provider's ValidateQuery method; the answer
''' comes back as a Boolean result object.
''' </summary>
Public Class SMS_CollectionRuleQueryRepository
    Inherits SMS_BaseRepository(Of SMS_CollectionRuleQuery)

    Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
        _SearchProperties = "QueryID,RuleName".Split(","c)
    End Sub
#Region "Methods"
    ''' <summary>
    '''   Verifies the WQL that defines the collection‐membership rules meets the following criteria:
    '''   (1) Does not query any dynamic values.
    '''   (2) Returns the ResourceID property of one and only one class. (That is, the SELECT clause 
    '''   must specify o.ResourceID for one and only one alias o).
    '''   (3) Returns all instances of all classes referred to in the FROM or JOIN clauses.
    '''   (4) Accurately represents the relationship between resource and collection.
    '''   (5) Is evaluated based on the current resource property values.
    ''' </summary>
    ''' <param name="WQLQuery">
    ''' </param>
    ''' <returns>
    '''   The method returns TRUE if the Collection‐membership rule query meets all criteria.
    '''   The method returns FALSE if the Collection‐membership rule query does not meeet all criteria.
    ''' </returns>
    Public Function ValidateQuery(WQLQuery As String) As SMS_BooleanResult

        _Logger.Debug("Called ValidateQuery with WQLQuery: {0}", WQLQuery)

        'Default return value
        Dim Result As New SMS_BooleanResult
        ' False is also what callers get for an empty query or a ManagementException; only
        ' other exceptions escape to the caller.
        Result.ReturnValue = False

        ' An empty query never reaches the provider, so SMS_ExtendedStatus stays unset in that
        ' case.
        If String.IsNullOrEmpty(WQLQuery) Then
            _Logger.Error("No WQLQuery supplied")
            Return Result
        End If

        Try
            'Set parameters
            Dim Params As New Dictionary(Of String, Object)
            Params.Add("WQLQuery", WQLQuery)

            'Execute the method
            Dim WMIResult As Management.ManagementBaseObject = ExecuteMethod("ValidateQuery", Params)

            ' The provider's answer replaces the False default only when the call returns
            ' without a ManagementException.
            Result.ReturnValue = WMIResult.Properties("ReturnValue").Value

        Catch ex As Management.ManagementException
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on ValidateQuery: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on ValidateQuery: " & ex.Message, ex)
            Throw
        End Try

        Return Result

    End Function

#End Region

End Class
