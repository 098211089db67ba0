' Reads and changes collections through WMI. It can list collections under a parent or those
' containing a resource, create a collection and link it under a parent, and call the collection
' class's instance and static methods for membership rules, client approval and blocking, refresh,
' loop checks and result counts. Most operations build a WQL string or a dictionary of
' in-parameters, pass it to the inherited ExecuteQuery or ExecuteMethod, and turn the returned
' object into a typed result through UtilityClass.ConvertFromWMI. Method results start with
' ReturnValue -1, which stays in place unless the server call completes. A ManagementException is
' mapped into SMS_ExtendedStatus on the returned result, while any other exception is logged and
' rethrown.
Imports SelraVik.ConfigMgr.WMI
Imports System.Management
Imports SelraVik.WMI
Imports SelraVik.WMI.UtilityClass

Namespace Global.SelraVik.ConfigMgr
''' <summary>
''' Repository bound to the SMS_Collection model type; connection handling, querying, instance
''' lookup and method invocation come from SMS_BaseRepository.
''' </summary>
Public Class SMS_CollectionRepository
    Inherits SMS_BaseRepository(Of WMI.SMS_Collection)
    ''' <summary>
    ''' Default parent ID for GetByParentCollection and Create, so omitting that argument lists or
    ''' links collections under this fixed value.
    ''' </summary>
    Private Const _CollectionRoot = "COLLROOT"
    ''' <summary>
    ''' Maps a rule's .NET type name to the WMI class object fetched for it. AddMembershipRule fills
    ''' it lazily, and it lives as long as this repository instance. Entries are cloned before use,
    ''' so the stored template never carries a caller's rule values.
    ''' </summary>
    Private Cache As New Dictionary(Of String, Object)

    Public Sub New(ByVal connectionManager As WMI.ConnectionManager)
        MyBase.New(connectionManager)

        ' Base-class settings: the properties searched by the inherited lookups, and the key
        ' property that also sits between the class name and the quoted ID in the object paths
        ' built by VerifyNoLoops.
        _SearchProperties = "CollectionID,Name,Comment".Split(",")
        _Identifier = "CollectionID"
    End Sub


    ''' <summary>
    ''' Returns only direct children, because the subquery matches link rows whose
    ''' ParentCollectionID equals the given value exactly; grandchildren need a further call per
    ''' child.
    ''' </summary>
    Public Function GetByParentCollection(Optional ParentCollectionID As String = _CollectionRoot) As IEnumerable(Of WMI.SMS_Collection)
        _Logger.Debug("Called GetByParentCollection for ParentCollectionID {0}.", ParentCollectionID)

        Dim result As New List(Of WMI.SMS_Collection)

        Try
            Dim Query = "SELECT * FROM SMS_Collection WHERE CollectionID IN (SELECT subCollectionID FROM SMS_CollectToSubCollect WHERE ParentCollectionID = '{0}')"
            ' Backslashes are doubled before quotes are escaped. Reversing the order would turn
            ' the backslash added before a quote into an escaped backslash and leave the quote
            ' bare, so O'Brien must become O\'Brien, not O\\'Brien. Nothing is replaced by an
            ' empty string so Replace is never called on a null reference.
            Query = String.Format(Query, If(ParentCollectionID, "").Replace("\", "\\").Replace("'", "\'"))

            ' The list built above is replaced by the query's result, so an empty match returns an
            ' empty collection rather than Nothing.
            result = ExecuteQuery(Query)
        Catch ex As Exception
            _Logger.DebugException("Exception on GetByParentCollection: " & ex.Message, ex)
            ' Rethrowing with Throw alone keeps the original stack trace; no partial list is
            ' returned on failure.
            Throw
        End Try

        _Logger.Debug("Returning {0} collections", result.Count)
        Return result
    End Function

    ''' <summary>
    ''' Uses SMS_FullCollectionMembership, so every collection that currently lists the resource as
    ''' a member is returned, regardless of which rule put it there.
    ''' </summary>
    Public Function GetByResource(ResourceID As Integer) As IEnumerable(Of WMI.SMS_Collection)
        _Logger.Debug("Called GetByResource for ParentCollectionID {0}.", ResourceID)

        Dim result As New List(Of WMI.SMS_Collection)

        ' Zero is treated as a missing ID and raises ArgumentNullException before any query is
        ' sent.
        If IsNothing(ResourceID) OrElse ResourceID = 0 Then
            _Logger.Error("No ResourceID supplied.")
            Throw New ArgumentNullException("ResourceID")
        End If

        Try
            Dim Query = "SELECT * FROM SMS_Collection WHERE CollectionID IN (SELECT CollectionID FROM SMS_FullCollectionMembership WHERE ResourceID = {0})"
            ' The integer is inserted without quotes because ResourceID is compared as a number,
            ' e.g. 16777220 gives "WHERE ResourceID = 16777220".
            Query = String.Format(Query, ResourceID)

            result = ExecuteQuery(Query)
        Catch ex As Exception
            _Logger.DebugException("Exception on GetByResource: " & ex.Message, ex)
            Throw
        End Try

        _Logger.Debug("Returning {0} collections", result.Count)
        Return result
    End Function

    ''' <summary>
    ''' Works in two server steps: it saves a new collection instance, then creates the parent link
    ''' through SMS_CollectToSubCollectRepository. Success sets ReturnValue to 0 and carries the
    ''' converted collection; a missing instance or a ManagementException leaves ReturnValue at -1.
    ''' </summary>
    Public Function Create(ByVal Name As String, ByVal Comment As String, Optional ParentCollection As String = _CollectionRoot, Optional OwnedByThisSite As Boolean = True) As WMI.SMS_CreateCollectionResult
        _Logger.Debug("Called Create for new collection with Name={0}, Comment = {1} and ParentCollection={2}.", Name, Comment, ParentCollection)
        Dim Result As New WMI.SMS_CreateCollectionResult With {.ReturnValue = -1}
        Dim mo As ManagementObject
        Dim newCollection As WMI.SMS_CollectToSubCollect
        Dim CollToSubCollectRepository As SMS_CollectToSubCollectRepository

        Try
            ' Returns a fresh, unsaved instance of the repository's class; only Name, Comment and
            ' OwnedByThisSite are set on it before saving.
            mo = _ConnectionManager.CreateInstance(_ClassName)

            If Not IsNothing(mo) Then
                mo.Properties("Name").Value = Name
                mo.Properties("Comment").Value = Comment
                mo.Properties("OwnedByThisSite").Value = OwnedByThisSite

                _Logger.Debug("Creating collection")
                ' Put writes the instance to the server. Get then re-reads it so the CollectionID
                ' assigned on save can be read for the link below.
                mo.Put()
                mo.Get()

                CollToSubCollectRepository = New SMS_CollectToSubCollectRepository(_ConnectionManager)
                ' By this point the collection is already saved. A ManagementException raised
                ' while linking is caught below, leaving the collection in place while the
                ' returned result still reports -1.
                newCollection = CollToSubCollectRepository.Create(mo.Properties("CollectionID").Value, ParentCollection)

                Result.SMS_Collection = ConvertFromWMI(mo)
                Result.ReturnValue = 0

                Return Result
            End If

            ' Reached only when CreateInstance returned Nothing; the method then returns the -1
            ' result with no extended status attached.
            _Logger.Error("Unable to get new {0} object.", _ClassName)
        Catch ex As ManagementException
            ' The provider's ErrorInformation object is converted into SMS_ExtendedStatus, so the
            ' caller gets the failure details on the returned result instead of an exception.
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on Create: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on Create: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Shadows hides the base Delete, so it is bound by the static type: calls through an
    ''' SMS_BaseRepository reference reach the base method directly.
    ''' </summary>
    Public Shadows Function Delete(CollectionID As String) As WMI.SMS_BaseResult
        Return MyBase.Delete(CollectionID)
    End Function

    ''' <summary>
    ''' The rule's .NET type name is used as the WMI class name, so each rule class must share its
    ''' name with a WMI class for GetClassObject to find it. The filled copy of that class is passed
    ''' as collectionRule to the instance method on the given collection.
    ''' </summary>
    Public Function AddMembershipRule(ByVal CollectionID As String, ByVal CollectionRule As WMI.SMS_CollectionRule) As WMI.SMS_AddMembershipRuleResult
        _Logger.Debug("Called AddMembershipRule for Collection {0}.", CollectionID)
        Dim Result As New WMI.SMS_AddMembershipRuleResult With {.ReturnValue = -1},
            mo As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No Collection supplied.")
            ' Both guards throw ArgumentNullException without a parameter name, before any server
            ' call.
            Throw New ArgumentNullException
        End If

        If IsNothing(CollectionRule) Then
            _Logger.Error("No CollectionRule supplied.")
            Throw New ArgumentNullException
        End If

        Dim inParams As New Dictionary(Of String, Object)
        Try
            Dim t = CollectionRule.GetType.Name
            ' Only the first rule of a given type reaches the server for its class object; later
            ' calls on this repository reuse the cached one.
            If Not Cache.ContainsKey(t) Then
                Cache.Add(t, _ConnectionManager.GetClassObject(t))
            End If

            ' The cache holds Object, so Clone is late-bound. The copy is what
            ' ConvertObjectToWMIObject fills from the rule's properties.
            Dim inParam = Cache(t).Clone
            ConvertObjectToWMIObject(CollectionRule, inParam)

            inParams.Add("collectionRule", inParam)

            mo = ExecuteMethod(CollectionID, "AddMembershipRule", inParams)
            ' On success the whole result is replaced by the converted output parameters, so
            ' ReturnValue and any other fields come from the server.
            Result = UtilityClass.ConvertFromWMI(mo, GetType(WMI.SMS_AddMembershipRuleResult))
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on AddMembershipRule: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on AddMembershipRule: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Converts every rule before making one AddMembershipRules call with all of them as an array.
    ''' A failure during conversion therefore sends nothing.
    ''' </summary>
    Public Function AddMembershipRules(ByVal CollectionID As String, ByVal CollectionRules() As WMI.SMS_CollectionRule) As WMI.SMS_AddMembershipRulesResult
        _Logger.Debug("Called AddMembershipRules for Collection {0} adding {1} rules.", CollectionID, CollectionRules.Count)
        Dim Result As New WMI.SMS_AddMembershipRulesResult With {.ReturnValue = -1},
            mo As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No Collection supplied.")
            Throw New ArgumentNullException
        End If

        If IsNothing(CollectionRules) Then
            _Logger.Error("No CollectionRules supplied.")
            Throw New ArgumentNullException
        End If

        Dim inParams As New Dictionary(Of String, Object)
        Dim inParam As ManagementBaseObject
        ' This class-object cache is local to the call, unlike the shared Cache field. For
        ' example, a batch of 100 direct rules fetches its class object once and discards it when
        ' the method returns.
        Dim ruleClassCache As New Dictionary(Of String, Object)
        Try
            Dim inParamList As New ArrayList
            For Each Rule As WMI.SMS_CollectionRule In CollectionRules
                If Not ruleClassCache.ContainsKey(Rule.GetType.Name) Then
                    ruleClassCache.Add(Rule.GetType.Name, _ConnectionManager.GetClassObject(Rule.GetType.Name))
                End If

                inParam = ruleClassCache(Rule.GetType.Name).Clone
                ConvertObjectToWMIObject(Rule, inParam)

                inParamList.Add(inParam)
            Next
            ' ToArray yields an Object array of the filled WMI objects, in the same order as
            ' CollectionRules.
            inParams.Add("collectionRules", inParamList.ToArray)

            mo = ExecuteMethod(CollectionID, "AddMembershipRules", inParams)
            Result = UtilityClass.ConvertFromWMI(mo, GetType(WMI.SMS_AddMembershipRulesResult))
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on AddMembershipRules: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on AddMembershipRules: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Calls a class-level method, so no collection ID is involved. Passing Approved as False sends
    ''' the same call with the flag cleared. A Nothing array returns the -1 result without throwing,
    ''' unlike the methods that guard a collection ID.
    ''' </summary>
    Public Function ApproveClients(ByVal ResourceIDs() As Integer, Optional Approved As Boolean = True) As WMI.SMS_BaseResult
        _Logger.Debug("Called ApproveClients for {0} resources.", If(IsNothing(ResourceIDs), 0, ResourceIDs.Count))

        Dim Result As New WMI.SMS_BaseResult With {.ReturnValue = -1}, mo As ManagementBaseObject

        If IsNothing(ResourceIDs) Then
            _Logger.Error("No ResourceIDs supplied")
            Return Result
        End If

        Try
            ' Collect in Params 
            Dim inParams As New Dictionary(Of String, Object)
            inParams.Add("ResourceIDs", ResourceIDs)
            inParams.Add("Approved", Approved)
            mo = ExecuteMethod("ApproveClients", inParams)

            ' Only ReturnValue is copied from the output parameters; no other output field is
            ' converted here.
            Result.ReturnValue = mo.Properties("ReturnValue").Value
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on ApproveClients: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on ApproveClients: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same pattern as ApproveClients: a class-level call with the ID array and a Blocked flag, and
    ''' a Nothing array returns -1 without a server call.
    ''' </summary>
    Public Function BlockClients(ByVal ResourceIDs() As Integer, Optional Blocked As Boolean = True) As WMI.SMS_BaseResult
        _Logger.Debug("Called BlockClients for {0} resources.", If(IsNothing(ResourceIDs), 0, ResourceIDs.Count))

        Dim Result As New WMI.SMS_BaseResult With {.ReturnValue = -1}, mo As ManagementBaseObject
        If IsNothing(ResourceIDs) Then
            _Logger.Error("No ResourceIDs supplied")
            Return Result
        End If

        Try
            ' Collect in Params 
            Dim inParams As New Dictionary(Of String, Object)
            inParams.Add("ResourceIDs", ResourceIDs)
            inParams.Add("Blocked", Blocked)

            mo = ExecuteMethod("BlockClients", inParams)
            Result.ReturnValue = mo.Properties("ReturnValue").Value
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on BlockClients: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on BlockClients: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Invokes an instance method on the given collection. A missing ID throws, but a server-side
    ''' failure comes back as extended status.
    ''' </summary>
    Public Function ClearLastNBSAdvForCollection(ByVal CollectionID As String) As WMI.SMS_BaseResult
        _Logger.Debug("Called ClearLastNBSAdvForCollection for Collection {0}.", CollectionID)

        Dim Result As New WMI.SMS_BaseResult With {.ReturnValue = -1}, mo, res As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No CollectionID supplied.")
            Throw New ArgumentNullException("CollectionID")
        End If

        Try
            mo = GetInstance(CollectionID, True)

            ' The method takes no in-parameters, so Nothing is passed for the dictionary.
            res = ExecuteMethod(CollectionID, "ClearLastNBSAdvForCollection", Nothing)
            Result.ReturnValue = res.Properties("ReturnValue").Value
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on ClearLastNBSAdvForCollection: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on ClearLastNBSAdvForCollection: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Class-level counterpart that acts on a list of resource IDs instead of a collection; a
    ''' Nothing array returns -1 without a server call.
    ''' </summary>
    Public Function ClearLastNBSAdvForMachines(ByVal ResourceIDs() As Integer) As WMI.SMS_BaseResult
        _Logger.Debug("Called ClearLastNBSAdvForMachines for {0} resources.", If(IsNothing(ResourceIDs), 0, ResourceIDs.Count))

        Dim Result As New WMI.SMS_BaseResult With {.ReturnValue = -1}, mo As ManagementBaseObject
        If IsNothing(ResourceIDs) Then
            _Logger.Error("No ResourceIDs supplied")
            Return Result
        End If

        Try
            ' Collect in Params 
            Dim inParams As New Dictionary(Of String, Object)
            inParams.Add("ResourceIDs", ResourceIDs)

            mo = ExecuteMethod("ClearLastNBSAdvForMachines", inParams)

            Result.ReturnValue = mo.Properties("ReturnValue").Value
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on ClearLastNBSAdvForMachines: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on ClearLastNBSAdvForMachines: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Instance method with no in-parameters; the outcome is read only from ReturnValue.
    ''' </summary>
    Public Function DeleteAllMembers(ByVal CollectionID As String) As WMI.SMS_BaseResult
        _Logger.Debug("Called DeleteAllMembers for Collection {0}.", CollectionID)

        Dim Result As New WMI.SMS_BaseResult With {.ReturnValue = -1}, mo As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No CollectionID supplied.")
            Throw New ArgumentNullException("CollectionID")
        End If

        Try
            mo = ExecuteMethod(CollectionID, "DeleteAllMembers", Nothing)
            Result.ReturnValue = mo.Properties("ReturnValue").Value
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on DeleteAllmembers: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on DeleteAllMembers: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Unlike AddMembershipRule, this builds a new instance of the rule's class and copies only its
    ''' key value: ResourceID for direct rules, QueryID for query rules. Any other rule type is
    ''' rejected.
    ''' </summary>
    Public Function DeleteMembershipRule(ByVal CollectionID As String, ByVal CollectionRule As WMI.SMS_CollectionRule) As WMI.SMS_BaseResult
        _Logger.Debug("Called DeleteMembershipRule for Collection {0} and Rule {1}.", CollectionID, If(IsNothing(CollectionRule), Nothing, CollectionRule.RuleName))
        Dim Result As New WMI.SMS_BaseResult With {.ReturnValue = -1}, mo As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No CollectionID supplied.")
            Throw New ArgumentNullException("CollectionID")
        End If

        If IsNothing(CollectionRule) Then
            _Logger.Error("No CollectionRule supplied.")
            Throw New ArgumentNullException("CollectionRule")
        End If

        Try
            ' A new instance is created on every call; no class object is cached on this path.
            Dim inParam As ManagementObject = _ConnectionManager.CreateInstance(CollectionRule.GetType.Name)
            If TypeOf CollectionRule Is WMI.SMS_CollectionRuleDirect Then
                inParam("ResourceID") = CType(CollectionRule, WMI.SMS_CollectionRuleDirect).ResourceID
            ElseIf TypeOf CollectionRule Is WMI.SMS_CollectionRuleQuery Then
                inParam("QueryID") = CType(CollectionRule, WMI.SMS_CollectionRuleQuery).QueryID
            Else
                ' ArgumentException is not a ManagementException, so the general handler logs it
                ' and rethrows it to the caller.
                Throw New ArgumentException("Rule must either be SMS_CollectionRuleDirect or SMS_CollectionRuleQuery.", "Rule")
            End If

            Dim inParams As New Dictionary(Of String, Object)
            inParams.Add("collectionRule", inParam)

            mo = ExecuteMethod(CollectionID, "DeleteMembershipRule", inParams)
            Result = UtilityClass.ConvertFromWMI(mo, GetType(WMI.SMS_BaseResult))
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on DeleteMembershipRule: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on DeleteMembershipRule: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Builds one key-only instance per rule and sends them in a single DeleteMembershipRules call.
    ''' One unsupported rule type aborts the whole batch before the server is contacted.
    ''' </summary>
    Public Function DeleteMembershipRules(ByVal CollectionID As String, ByVal CollectionRules() As WMI.SMS_CollectionRule) As WMI.SMS_BaseResult
        _Logger.Debug("Called DeleteMembershipRule for Collection {0} and {1} collection rules.", CollectionID, CollectionRules.Count)
        Dim Result As New WMI.SMS_BaseResult With {.ReturnValue = -1}, mo As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No CollectionID supplied.")
            Throw New ArgumentNullException("CollectionID")
        End If

        If IsNothing(CollectionRules) Then
            _Logger.Error("No Collection Rules supplied.")
            Throw New ArgumentNullException("CollectionRules")
        End If

        Try
            Dim inParams As ArrayList = New ArrayList
            For Each Rule As WMI.SMS_CollectionRule In CollectionRules
                Dim inParam As ManagementObject = _ConnectionManager.CreateInstance(Rule.GetType.Name)
                If TypeOf Rule Is WMI.SMS_CollectionRuleDirect Then
                    inParam("ResourceID") = CType(Rule, WMI.SMS_CollectionRuleDirect).ResourceID
                ElseIf TypeOf Rule Is WMI.SMS_CollectionRuleQuery Then
                    inParam("QueryID") = CType(Rule, WMI.SMS_CollectionRuleQuery).QueryID
                Else
                    Throw New ArgumentException("Rule must either be SMS_CollectionRuleDirect or SMS_CollectionRuleQuery.", "Rule")
                End If

                inParams.Add(inParam)
            Next

            Dim Params As New Dictionary(Of String, Object)
            ' The ArrayList of rule instances is passed as the collectionRules value.
            Params.Add("collectionRules", inParams)
            mo = ExecuteMethod(CollectionID, "DeleteMembershipRules", Params)
            Result = UtilityClass.ConvertFromWMI(mo, GetType(WMI.SMS_BaseResult))
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on DeleteMembershipRules: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on DeleteMembershipRules: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Class-level method whose Collection parameter takes the collection ID as a plain string; the
    ''' converted output replaces the -1 result.
    ''' </summary>
    Public Function GetNumResults(ByVal CollectionID As String) As WMI.SMS_GetNumResult
        _Logger.Debug("Called GetNumResults for Collection {0}.", CollectionID)
        Dim Result As New WMI.SMS_GetNumResult With {.ReturnValue = -1}
        Dim mo As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No CollectionID supplied.")
            Throw New ArgumentNullException("CollectionID")
        End If

        Try
            Dim inParams As New Dictionary(Of String, Object)
            inParams.Add("Collection", CollectionID)

            mo = ExecuteMethod("GetNumResults", inParams)
            Result = UtilityClass.ConvertFromWMI(mo, GetType(WMI.SMS_GetNumResult))
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)

            _Logger.Error("Error on GetNumResults: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on GetNumResults: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Same call shape as GetNumResults but invokes GetTotalNumResults; the converted output
    ''' replaces the -1 result.
    ''' </summary>
    Public Function GetTotalNumResults(ByVal CollectionID As String) As WMI.SMS_GetTotalNumResult
        _Logger.Debug("Called GetTotalNumResults for Collection {0}.", CollectionID)

        Dim Result As New WMI.SMS_GetTotalNumResult With {.ReturnValue = -1}
        Dim mo As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No CollectionID supplied.")
            Throw New ArgumentNullException("CollectionID")
        End If

        Try
            Dim inParams As New Dictionary(Of String, Object)
            inParams.Add("Collection", CollectionID)

            mo = ExecuteMethod("GetTotalNumResults", inParams)
            Result = UtilityClass.ConvertFromWMI(mo, GetType(WMI.SMS_GetTotalNumResult))
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on GetTotalNumResults: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on GetTotalNumResults: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Instance method on the collection; the flag is passed as includesubcollections so the server
    ''' decides whether nested collections are refreshed as well.
    ''' </summary>
    Public Function RequestRefresh(ByVal CollectionID As String, ByVal IncludeSubcollections As Boolean) As WMI.SMS_BaseResult
        _Logger.Debug("Called RequestRefresh for Collection {0}.", CollectionID)

        Dim Result As New WMI.SMS_BaseResult With {.ReturnValue = -1}
        Dim mo As ManagementBaseObject

        If String.IsNullOrEmpty(CollectionID) Then
            _Logger.Error("No CollectionID supplied.")
            Throw New ArgumentNullException("CollectionID")
        End If

        Try
            Dim inParams As New Dictionary(Of String, Object)
            ' The parameter name must match the WMI method's parameter name, since the dictionary
            ' key is used to fill the in-parameters.
            inParams.Add("includesubcollections", IncludeSubcollections)

            mo = ExecuteMethod(CollectionID, "RequestRefresh", inParams)
            Result = UtilityClass.ConvertFromWMI(mo, GetType(WMI.SMS_BaseResult))
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on RequestRefresh: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on RequestRefresh: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Checks SubCollectionID before ParentCollectionID, so when both are empty the exception names
    ''' SubCollectionID. Both IDs are passed as object paths to the class-level VerifyNoLoops
    ''' method.
    ''' </summary>
    Public Function VerifyNoLoops(ByVal ParentCollectionID As String, ByVal SubCollectionID As String) As WMI.SMS_VerifyNoLoopsResult
        _Logger.Debug("Called VerifyNoLoops for ParentCollection {0} and SubCollection {1}.", ParentCollectionID, SubCollectionID)

        Dim Result As New WMI.SMS_VerifyNoLoopsResult With {.ReturnValue = -1}, mo As ManagementBaseObject
        If String.IsNullOrEmpty(SubCollectionID) Then
            _Logger.Error("No SubCollectionID supplied.")
            Throw New ArgumentNullException("SubCollectionID")
        End If

        If String.IsNullOrEmpty(ParentCollectionID) Then
            _Logger.Error("No ParentCollectionID supplied.")
            Throw New ArgumentNullException("ParentCollectionID")
        End If

        Try
            ' Builds a path of the form Class.Key='ID', e.g. class C with identifier CollectionID
            ' and ID XYZ00010 gives C.CollectionID='XYZ00010'.
            Dim SubCollectionPath As String = String.Format("{0}.{1}='{2}'", _ClassName, _Identifier, SubCollectionID)
            Dim ParentCollectionPath As String = String.Format("{0}.{1}='{2}'", _ClassName, _Identifier, ParentCollectionID)

            Dim inParams As New Dictionary(Of String, Object)
            inParams.Add("parentCollection", ParentCollectionPath)
            inParams.Add("subCollection", SubCollectionPath)

            mo = ExecuteMethod("VerifyNoLoops", inParams)
            ' The converted output replaces the -1 result, so the caller reads the loop check
            ' outcome from the server's reply.
            Result = UtilityClass.ConvertFromWMI(mo, GetType(WMI.SMS_VerifyNoLoopsResult))
        Catch ex As ManagementException
            Result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(WMI.SMS_ExtendedStatus)), WMI.SMS_ExtendedStatus)
            _Logger.Error("Error on VerifyNoLoops: {0}", Result.SMS_ExtendedStatus.Description)
        Catch ex As Exception
            _Logger.ErrorException("Exception on VerifyNoLoops: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

End Class
End Namespace
