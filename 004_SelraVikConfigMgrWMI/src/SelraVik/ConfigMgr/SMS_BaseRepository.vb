Imports SelraVik.ConfigMgr.WMI
#Region " Imports "

Imports System.Management
Imports NLog
Imports SelraVik.WMI

#End Region

Namespace Global.SelraVik.ConfigMgr


    ''' <summary>
    ''' Base for repositories whose entity type name is also the WMI class name queried on the
    ''' server. Derived classes set _Identifier and _SearchProperties in their constructors.
    ''' </summary>
    Public MustInherit Class SMS_BaseRepository(Of TEntity As SMS_BaseClass)

#Region " Protected Fields "

        Protected _ClassName As String
        Protected _Identifier As String
        Protected _SearchProperties() As String
        Protected _ConnectionManager As ConnectionManager
#End Region

#Region " Logging "

        ''' <summary>
        ''' The logger is named after the class the call site is in, so all repositories log under
        ''' the base class name.
        ''' </summary>
        Protected _Logger As Logger = LogManager.GetCurrentClassLogger()

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Creates a new repository instance.
        ''' </summary>
        ''' <param name="ConnectionManager">SCCM ConnectionManager</param>
        ''' <exception cref="System.ArgumentNullException">Occurs when the supplied parameter 'ConnectionManager' is NULL</exception>
        Public Sub New(ConnectionManager As ConnectionManager)

            If IsNothing(ConnectionManager) Then
                _Logger.Error("No ConnectionManager supplied.")
                Throw New ArgumentNullException("ConnectionManager")
            End If

            _ConnectionManager = ConnectionManager
            ' Taken from the entity type's name, so each entity class must carry exactly the WMI
            ' class name, e.g. SMS_BootImagePackage.
            _ClassName = GetType(TEntity).Name

        End Sub

#End Region

        ''' <summary>
        ''' Gets an instance by ID
        ''' </summary>
        ''' <param name="Identifier">String containing the Identifier to search for</param>
        ''' <returns>The object's instance</returns>
        ''' <exception cref="ArgumentNullException">Is thrown if the provided parameter Identifier contains NULL</exception>
        ''' <exception cref="ManagementException">Is thrown if an error occur while getting the instance</exception>
        Public Overridable Function [Get](Identifier As String, Optional GetLazyProperties As Boolean = True) As TEntity
            _Logger.Debug("Called Get with Identifier {0}.", Identifier)

            If String.IsNullOrEmpty(Identifier) Then
                _Logger.Debug("No Identifier supplied.")
                Throw New ArgumentNullException("Identifier")
            End If

            ' Get ManagementObject
            Dim wmiobj = GetInstance(Identifier, True)

            Return ConvertFromWMI(wmiobj)
        End Function

        ''' <summary>
        ''' Returns the management object itself for more sophisticated operations
        ''' </summary>
        ''' <param name="Identifier">String containing the Identifier to search for</param>
        ''' <returns>The management object</returns>
        Public Function GetInstance(Identifier As String, Optional GetLazyProperties As Boolean = True) As ManagementBaseObject
            _Logger.Debug("Called GetInstance for Class {0} with Identifier {1}.", _ClassName, Identifier)

            If String.IsNullOrEmpty(Identifier) Then
                _Logger.Error("No Identifier supplied")
                Throw New ArgumentNullException("Identifier")
            End If

            Try
                ' Build Identifier if necessary
                Dim identQuery As String

                ' Query management objects
                If Identifier.Contains("="c) Then
                    ' Identifier already contains path data
                    identQuery = Identifier
                Else
                    ' The key name comes from the [Key] attributes on TEntity. _Identifier is not
                    ' used here, and a class with two or more keys needs a full path like
                    ' "A='1',B='2'".
                    Dim identCount = UtilityClass.GetPropertiesWithAttribute(GetType(TEntity), GetType(System.ComponentModel.DataAnnotations.KeyAttribute)).Count

                    If identCount > 1 Then
                        _Logger.Error("Class {0} contains {1} keys. Identifier must be defined explicitly.", _ClassName, identCount)
                        Throw New ArgumentException(String.Format("Class {0} contains {1} keys. Identifier must be defined explicitly.", _ClassName, identCount))
                    ElseIf identCount = 1 Then
                        ' Get the key
                        Dim identName = UtilityClass.GetPropertiesWithAttribute(GetType(TEntity), GetType(System.ComponentModel.DataAnnotations.KeyAttribute)).First.Name
                        ' With key PackageID and Identifier ABC00001 this gives
                        ' "PackageID='ABC00001'". The overload below turns that into
                        ' "SMS_BootImagePackage.PackageID='ABC00001'".
                        identQuery = String.Format("{0}='{1}'", identName, Identifier)
                    Else
                        _Logger.Error("No key defined for class {0}. Identifier must be defined explicitly.", _ClassName)
                        Throw New ArgumentException("No key defined for class " & _ClassName, "Identifier")
                    End If
                End If

                Return GetInstance(_ClassName, identQuery)

            Catch ex As ManagementException
                ' Logs only the provider's description and rethrows the original exception
                ' unchanged.
                _Logger.Error("Error on GetInstance: {0}", ex.ErrorInformation.Properties("Description").Value)
                Throw
            Catch ex As Exception
                _Logger.DebugException("Exception on GetInstance: " & ex.Message, ex)
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Returns the management object itself for more sophisticated operations
        ''' </summary>
        ''' <param name="Identifier">String containing the Identifier to search for</param>
        ''' <returns>The management object</returns>
        Public Function GetInstance(EntityClass As String, Identifier As String) As ManagementBaseObject
            _Logger.Debug("Called GetInstance for Class {0} with Identifier {1}.", EntityClass, Identifier)

            If String.IsNullOrEmpty(Identifier) Then
                _Logger.Error("No Identifier supplied")
                Throw New ArgumentNullException("Identifier")
            End If

            If String.IsNullOrEmpty(EntityClass) Then
                _Logger.Error("No EntityClass supplied")
                Throw New ArgumentNullException("EntityClass")
            End If

            Try
                ' The object path is the class name and the key part joined by a dot.
                Dim ident As String = String.Format("{0}.{1}", EntityClass, Identifier)

                Dim systemObj = _ConnectionManager.GetInstance(ident)

                Return systemObj

            Catch ex As Exception
                _Logger.DebugException("Exception on GetInstance: " & ex.Message, ex)
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Creates a new instance of a WMI class.
        ''' </summary>
        ''' <returns>The created instance</returns>
        ''' <exception cref="ManagementException">Is thrown when the provider is unable to create a new instance</exception>
        Function CreateInstance() As ManagementObject
            _Logger.Debug("Called CreateInstance for Class {0}.", _ClassName)

            Try
                Dim entity = _ConnectionManager.CreateInstance(_ClassName)

                Return entity

            Catch ex As Exception
                _Logger.DebugException("Exception on CreateInstance: " & ex.Message, ex)
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Gets all objects
        ''' </summary>
        ''' <returns>The colleciton of objects</returns>
        ''' <exception cref="ManagementException">Is thrown when an error occurs while querying the provider</exception>
        Public Function GetAll(Optional GetLazyProperties As Boolean = False) As IEnumerable(Of TEntity)
            _Logger.Debug("Called GetAll.")
            Dim mos As ManagementObjectCollection
            ' No WHERE clause, so every instance of the class is returned.
            Dim query As String = String.Format("SELECT * FROM {0}", _ClassName)

            mos = _ConnectionManager.ExecuteQuery(query)

            Using mos
                Return EnumerateResults(mos, GetLazyProperties)
            End Using
        End Function

        ''' <summary>
        ''' Finds all entities matching a given SearchString
        ''' </summary>
        ''' <param name="searchString">The SearchString</param>
        ''' <returns>The entities found</returns>
        ''' <exception cref="ManagementException">Is thrown when the provider is unable to query the data</exception>
        Public Function Find(searchString As String) As IEnumerable(Of TEntity)
            _Logger.Debug("Called Find with searchString {0}.", searchString)

            Dim mos As ManagementObjectCollection
            Dim query As String = String.Format("SELECT * FROM {0}", _ClassName)
            Dim first As Boolean = True

            ' Null or empty search text still runs the query and returns all instances.
            If String.IsNullOrEmpty(searchString) Then
                _Logger.Warn("No searchString supplied. Could result in a large amount of data.")
            Else
                ' Check if searchstring contains conditions
                If searchString.Contains("="c) OrElse
                    searchString.Contains("<"c) OrElse
                    searchString.Contains(">"c) OrElse
                    searchString.Contains(" LIKE ") OrElse
                    searchString.Contains(" IN ") Then
                    ' Any comparison operator, or " LIKE " or " IN " with surrounding spaces,
                    ' makes the text count as a ready WHERE clause. It is appended as written, so
                    ' it must already be valid WQL.
                    query = query & " WHERE " & searchString
                Else
                    Dim op As String

                    ' Plain text is matched against every search property, joined with OR. With
                    ' {"SMSID"} and "ABC%" the query becomes "SELECT * FROM SMS_CertificateInfo
                    ' WHERE (SMSID LIKE 'ABC%')".
                    For Each propName In _SearchProperties
                        ' Check if wildcards are included and adjust operator accordingly
                        If searchString.Contains("%"c) Then
                            op = "LIKE"
                        Else
                            op = "="c
                        End If

                        ' Only the first condition opens the WHERE clause and the rest are added
                        ' with OR. With no search properties the query stays unfiltered.
                        If first Then
                            query &= String.Format(" WHERE ({0} {2} '{1}')", propName, EscapeWqlValue(searchString), op)
                            first = False
                        Else
                            query &= String.Format(" OR ({0} {2} '{1}')", propName, EscapeWqlValue(searchString), op)
                        End If
                    Next
                End If
            End If

            mos = _ConnectionManager.ExecuteQuery(query)

            Using mos
                Return EnumerateResults(mos)
            End Using
        End Function

        Public Function Find(SearchValues As Dictionary(Of String, String)) As IEnumerable(Of TEntity)
            _Logger.Debug("Called Find with custom search values.")
            Dim mos As ManagementObjectCollection
            Dim query As String = String.Format("SELECT * FROM {0}", _ClassName)
            Dim first As Boolean = True

            ' A null dictionary or an empty one leaves the query without WHERE, so all instances
            ' are returned.
            If SearchValues Is Nothing Then
                _Logger.Warn("No searchValues supplied. Could result in a large amount of data.")
            Else
                Dim op As String
                ' Keys go in as property names exactly as given and only the values are escaped.
                ' The conditions are joined with OR, so a match on any single pair is enough.
                For Each sv In SearchValues
                    ' Check if wildcards are included and adjust operator accordingly
                    If sv.Value.Contains("%"c) Then
                        op = "LIKE"
                    Else
                        op = "="c
                    End If

                    If first Then
                        query &= String.Format(" WHERE ({0} {2} '{1}')", sv.Key, EscapeWqlValue(sv.Value), op)
                        first = False
                    Else
                        query &= String.Format(" OR ({0} {2} '{1}')", sv.Key, EscapeWqlValue(sv.Value), op)
                    End If
                Next
            End If

            mos = _ConnectionManager.ExecuteQuery(query)
            Using mos
                Return EnumerateResults(mos)
            End Using
        End Function

        ''' <summary>
        ''' Escapes a value for use inside a quoted WQL string literal
        ''' </summary>
        Private Shared Function EscapeWqlValue(Value As String) As String
            ' Backslashes are doubled first, so the backslash added before each quote is not
            ' doubled again. For example, a'b\c becomes a\'b\\c.
            Return Value.Replace("\", "\\").Replace("'", "\'")
        End Function

        ''' <summary>
        ''' Executes a query and returns the result collection
        ''' </summary>
        ''' <param name="Query">The custom WMI query</param>
        ''' <returns>The resulting collection</returns>
        Public Function ExecuteQuery(Query As String) As IEnumerable(Of TEntity)
            _Logger.Debug("Called ExecuteQuery with custom query {0}", Query)

            Dim mos = _ConnectionManager.ExecuteQuery(Query)

            Using mos
                Return EnumerateResults(mos)
            End Using
        End Function

        ''' <summary>
        ''' Executes a method on the WMI class itself
        ''' </summary>
        ''' <param name="MethodName">The method's name</param>
        ''' <param name="MethodParameters">The method's parameters</param>
        ''' <returns>The method's return value.</returns>
        ''' <exception cref="ArgumentNullException">Is thrown if no method name is supplied</exception>
        Public Function ExecuteMethod(MethodName As String, MethodParameters As Dictionary(Of String, Object)) As ManagementBaseObject
            If String.IsNullOrEmpty(MethodName) Then
                _Logger.Error("No MethodName supplied. Skipping further processing.")
                Throw New ArgumentNullException("MethodName")
            End If

            If String.IsNullOrEmpty(_ClassName) Then
                _Logger.Error("Private variable _classname not set. Check class definition!")
                Throw New ArgumentNullException("_ClassName", "Private Variable _ClassName not set!")
            End If

            ' An empty instance path calls the method on the class itself, not on an instance.
            Dim methodResult As ManagementBaseObject = _ConnectionManager.ExecuteMethod(_ClassName, MethodName, MethodParameters, String.Empty)

            Return methodResult
        End Function

        ''' <summary>
        ''' Executes a method on the managed entity
        ''' </summary>
        ''' <param name="EntityID">The identifier of the entity</param>
        ''' <param name="MethodName">The method's name</param>
        ''' <param name="MethodParameters">The method's parameters</param>
        ''' <returns>The method's return value</returns>
        ''' <exception cref="ArgumentNullException">Is thrown if no method name is supplied</exception>
        Public Function ExecuteMethod(EntityID As String, MethodName As String, MethodParameters As Dictionary(Of String, Object)) As ManagementBaseObject
            If String.IsNullOrEmpty(MethodName) Then
                _Logger.Error("No MethodName supplied. Skipping further processing.")
                Throw New ArgumentNullException("MethodName")
            End If

            If String.IsNullOrEmpty(_ClassName) Then
                _Logger.Error("Private variable _classname not set. Check class definition!")
                Throw New ArgumentNullException("_ClassName", "Private Variable _ClassName not set!")
            End If

            ' If identifier is empty then invoke method on class.
            If String.IsNullOrEmpty(EntityID) Then
                Return ExecuteMethod(MethodName, MethodParameters)
            End If

            Dim id As String

            If EntityID.Contains("="c) Then
                id = EntityID
            Else
                ' Uses _Identifier from the derived class, not the [Key] attribute lookup that
                ' GetInstance uses.
                id = String.Format("{0}='{1}'", _Identifier, EntityID)
            End If

            Dim methodResult As ManagementBaseObject = _ConnectionManager.ExecuteMethod(_ClassName, MethodName, MethodParameters, id)

            Return methodResult
        End Function

        Public Function ExecuteMethod(MethodName As String, MethodParameters As Dictionary(Of String, Object), Result As SMS_BaseResult) As SMS_BaseResult
            If String.IsNullOrEmpty(MethodName) Then
                _Logger.Error("No MethodName supplied. Skipping further processing.")
                Throw New ArgumentNullException("MethodName")
            End If

            If String.IsNullOrEmpty(_ClassName) Then
                _Logger.Error("Private variable _classname not set. Check class definition!")
                Throw New ArgumentNullException("_ClassName", "Private Variable _ClassName not set!")
            End If

            If Result Is Nothing Then
                _Logger.Error("No Result type supplied. Skipping further processing")
                Throw New ArgumentNullException("Result")
            End If

            Dim resultObj As ManagementBaseObject = _ConnectionManager.ExecuteMethod(_ClassName, MethodName, MethodParameters, String.Empty)

            ' The passed Result only supplies the target type. A new object of that runtime type
            ' is built from the output parameters and returned.
            Result = CType(UtilityClass.ConvertFromWMI(resultObj, Result.GetType), SMS_BaseResult)

            Return Result
        End Function

        ''' <summary>
        ''' Deletes an object
        ''' </summary>
        ''' <param name="EntityID">ID of the object to delete</param>
        ''' <returns>A SMS_BaseResult instance providing the result</returns>
        ''' <exception cref="ArgumentNullException">Is thrown if no EntityID was supplied</exception>
        ''' <exception cref="ManagementException">Is thrown if an error occurs while deleting the object</exception>
        Protected Function Delete(EntityID As String) As SMS_BaseResult
            _Logger.Debug("Called Delete for {0} with ID {1}.", _ClassName, EntityID)

            Dim wmiResult As ManagementBaseObject
            ' Stays -1 unless Delete completes, so callers must check ReturnValue.
            Dim result As New SMS_BaseResult With {.ReturnValue = -1}

            If String.IsNullOrEmpty(EntityID) Then
                _Logger.Error("No EntityID supplied.")
                Throw New ArgumentNullException()
            End If

            Try
                ' Get Management Instance
                wmiResult = GetInstance(EntityID)

                If Not IsNothing(wmiResult) Then
                    _Logger.Debug("Deleting {0} with ID {1}.", _ClassName, EntityID)
                    CType(wmiResult, ManagementObject).Delete()
                    result.ReturnValue = 0
                Else
                    _Logger.Error("Unable to get Instance. Skipping further processing.")
                End If

            Catch ex As ManagementException
                ' A provider error is not thrown. It is returned in SMS_ExtendedStatus with
                ' ReturnValue still -1, while other exceptions are rethrown.
                _Logger.DebugException("ManagementException on Delete: " & ex.ErrorInformation.Properties("Description").Value, ex)
                result.SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
            Catch ex As Exception
                _Logger.DebugException("Exception on Delete: " & ex.Message, ex)
                Throw
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Enumerates the query's results and returns a list of objects
        ''' </summary>
        ''' <param name="Entities">Query result</param>
        ''' <returns>List containing the entitites</returns>
        Protected Function EnumerateResults(Entities As ManagementObjectCollection, Optional GetLazyProperties As Boolean = False) As IEnumerable(Of TEntity)
            _Logger.Debug("Enumerating Results.")

            Dim startTime As DateTime = DateTime.Now
            Dim entityCount As Integer = 0
            Dim entityList As New List(Of TEntity)

            _Logger.Debug("Enumerating Results. GetLazyProperties = {0}.", GetLazyProperties)

            Try
                ' Convert objects from result and get lazy properties
                For Each obj As ManagementObject In Entities
                    ' Get() reloads each instance from the server, one round trip per object, so
                    ' lazy properties are filled. This is slow on large result sets.
                    If GetLazyProperties Then
                        obj.Get()
                    End If
                    entityList.Add(ConvertFromWMI(obj))
                    entityCount += 1
                Next

            Catch ex As ManagementException
                _Logger.ErrorException("Error on EnumerateResults : " & ex.ErrorInformation.Properties("Description").Value, ex)
                Throw
            Catch ex As Exception
                _Logger.ErrorException("Error on EnumerateResults : " & ex.Message, ex)
                Throw
            End Try

            Dim Duration As TimeSpan = DateTime.Now - startTime

            ' For example, 2500 ms is logged as 2.5 seconds.
            _Logger.Debug("Enumerating {0} objects took {1} seconds.", entityCount, Duration.TotalMilliseconds / 1000)

            Return entityList

        End Function

        ''' <summary>
        ''' Converts a WMI object to a TEntity instance
        ''' </summary>
        ''' <param name="WMIObject">The WMI object to convert</param>
        ''' <returns>The TEntity instance</returns>
        ''' <exception cref="System.Management.ManagementException">Is thrown when an error occurs while converting the WMI object.</exception>
        Protected Function ConvertFromWMI(WMIObject As ManagementBaseObject) As TEntity
            Dim obj As TEntity = CType(GetType(TEntity).GetConstructor(New Type() {}).Invoke(New Object() {}), TEntity)
            ' The result is built from the WMI object's properties by UtilityClass.ConvertFromWMI.
            Return CType(UtilityClass.ConvertFromWMI(WMIObject, GetType(TEntity)), TEntity)
        End Function

        ''' <summary>
        ''' Converts a TEntity instance to a WMI object
        ''' </summary>
        ''' <param name="SourceObject">The source object to convert to a WMI object</param>
        ''' <param name="TargetWMIObject">The target WMI object</param>
        Protected Sub ConvertToWMI(SourceObject As Object, ByRef TargetWMIObject As ManagementBaseObject)
            UtilityClass.ConvertObjectToWMIObject(SourceObject, TargetWMIObject)
        End Sub

        Public Function GetKeyProperties() As IEnumerable(Of Reflection.PropertyInfo)
            ' Returns the public properties of TEntity that carry the [Key] attribute, the same
            ' ones GetInstance uses to build key paths.
            Return From p In GetType(TEntity).GetProperties() Where p.IsDefined(GetType(System.ComponentModel.DataAnnotations.KeyAttribute), False)
        End Function

        Public Function GetLazyProperties() As IEnumerable(Of Reflection.PropertyInfo)
            ' Returns the public properties of TEntity that carry LazyAttribute.
            Return From p In GetType(TEntity).GetProperties() Where p.IsDefined(GetType(LazyAttribute), False)
        End Function
    End Class

End Namespace
