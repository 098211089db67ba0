' Wraps WMI access through System.Management around one shared ManagementScope and an optional
' Context dictionary. GetClassObject and GetInstance copy each Context entry into ObjectGetOptions
' and bind to the scope. ExecuteMethod reaches its target through one of them, reuses cached
' input-parameter definitions, fills a clone of one and invokes the method with no timeout.
' CreateInstance yields new, unsaved instances in the same scope, either empty or copied from
' another object. Lookup failures are logged and returned as Nothing, while ExecuteMethod logs and
' rethrows.
Imports System.Management

Public Class ConnectionManagerBase 

#Region " Dll Declarations "

#End Region

#Region " Enums "

    Public Enum EscapeQuoteType
        SingleQuote = 0
        DoubleQuote = 1
    End Enum

#End Region

#Region " Private Members "

    ''' <summary>
    ''' Created with the manager and handed out by reference through ConnectionOptions, so callers
    ''' change this same object.
    ''' </summary>
    Protected _ConnectionOptions As New ConnectionOptions
    ''' <summary>
    ''' Every class and instance lookup and every CreateInstance call binds to this scope.
    ''' </summary>
    Protected _ManagementScope As ManagementScope
    Protected _Logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    Protected _NamedValueDictionary As New Core.SerializableNamedValueDictionary
    ''' <summary>
    ''' Maps class name joined directly to method name onto that method's input-parameter
    ''' definition, e.g. "Win32_Process" and "Create" give the key "Win32_ProcessCreate". It is
    ''' shared across calls and read or written only under SyncLock.
    ''' </summary>
    Protected _MethodParametersCache As New Dictionary(Of String, ManagementBaseObject)

#End Region
  
#Region " Constructor/Destructor "

    Public Sub New()

    End Sub

    Public Sub Dispose()
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' When set, each entry is copied into the named-value collection passed with every get and
    ''' invoke; Nothing means no context values are sent.
    ''' </summary>
    Public Property Context As Dictionary(Of String, Object)
   
    Public ReadOnly Property NamedValues() As Core.SerializableNamedValueDictionary
        Get
            Return _NamedValueDictionary
        End Get
    End Property

    Public ReadOnly Property ConnectionScope() As ManagementScope
        Get
            Return _ManagementScope
        End Get
    End Property

    Public ReadOnly Property ConnectionOptions() As ConnectionOptions
        Get
            Return _ConnectionOptions
        End Get
    End Property

#End Region

#Region " Public methods "

    Public Function Connect() As Boolean

    End Function

    Public Function ExecuteQuery() As ManagementObjectCollection

    End Function

    ''' <summary>
    ''' This function executes a <see cref="ManagementObject">ManagementObject</see> on the given <see cref="Object">class</see>.
    ''' </summary>
    ''' <param name="MethodClass">The  <see cref="Object">class</see> </param>
    ''' <param name="MethodName">The  <see cref="Object">method</see> to execute</param>
    ''' <param name="MethodParameters"></param>
    ''' <param name="Identifier"></param>
    ''' <returns>The <see cref="ManagementBaseObject">output parameters</see> of the method</returns>
    Public Overridable Function ExecuteMethod(ByVal methodClass As String, ByVal methodName As String, Optional ByVal methodParameters As Dictionary(Of String, Object) = Nothing, Optional ByVal Identifier As String = "") As ManagementBaseObject
        ' Declared outside the Try so the outer Finally can dispose whatever object was obtained.
        Dim _Object As ManagementObject = Nothing
        Try

            'Get current instance of the object
            If String.IsNullOrEmpty(Identifier) Then
                _Logger.Debug("Called ExecuteMethod for Class {0} and method {1}.", methodClass, methodName)
                ' GetClassObject logs its own failures and returns Nothing, so such a failure shows
                ' up here as an exception on the first use of _Object.
                _Object = GetClassObject(methodClass)
            Else
                _Logger.Debug("Called ExecuteMethod for Instance {0}.{2} and method {1}.", methodClass, methodName, Identifier)
                _Object = GetInstance(String.Format("{0}.{1}", methodClass, Identifier))
                ' GetInstance reports failure by returning Nothing, so it is turned into an
                ' exception here instead of failing later with a null reference.
                If _Object Is Nothing Then
                    Throw New InvalidOperationException(String.Format("Unable to get instance {0}.{1}.", methodClass, Identifier))
                End If
            End If

            Dim _Options As InvokeMethodOptions
            _Logger.Debug("Setting infinite timeout on method call.")

            'Create Invoke options based on current context
            If Context IsNot Nothing Then
                Dim _Context As New ManagementNamedValueCollection

                For Each _Value In Context
                    _Context.Add(_Value.Key, _Value.Value)
                Next
                _Options = New InvokeMethodOptions(_Context, ManagementOptions.InfiniteTimeout)
            Else
                _Options = New InvokeMethodOptions(Nothing, ManagementOptions.InfiniteTimeout)
            End If

            'Invoke the method
            If methodParameters IsNot Nothing AndAlso methodParameters.Count > 0 Then

                Dim _MethodParameters As ManagementBaseObject = Nothing
                Try
                    Dim _key As String = methodClass & methodName
                    'Is method already cached?
                    SyncLock _MethodParametersCache
                        If Not _MethodParametersCache.TryGetValue(_key, _MethodParameters) Then
                            _Logger.Debug("Getting input parameters definition.")

                            Dim _Start As DateTime = DateTime.Now
                            'Retrieve method signature
                            _MethodParameters = _Object.GetMethodParameters(methodName)
                            Dim elapsedTimeSpan As TimeSpan = DateTime.Now - _Start

                            _Logger.Debug("Getting input parameters definition took {0} seconds.", elapsedTimeSpan.TotalMilliseconds / 1000)
                            _Logger.Debug("Caching input parameters definition.")
                            'Cache signature
                            _MethodParametersCache.Add(_key, _MethodParameters)
                        Else
                            _Logger.Debug("Getting input parameters definition from local cache")
                        End If
                    End SyncLock
                    'Clone the instance
                    _MethodParameters = _MethodParameters.Clone

                    'Copy parms from cache to current instance
                    _Logger.Debug("Mapping supplied method parameters to input parameters.")
                    ' Receives the caller's values and the cloned definition, which is then passed
                    ' to InvokeMethod.
                    UtilityClass.MapParametersToParams(methodParameters, _MethodParameters)

                    'Execute method
                    _Logger.Debug("Invoking method {0} of class {1}.", methodName, methodClass)

                    Dim _Start1 As DateTime = DateTime.Now
                    Dim _OutputParameters As ManagementBaseObject = _Object.InvokeMethod(methodName, _MethodParameters, _Options)
                    Dim elapsedTimeSpan1 As TimeSpan = DateTime.Now - _Start1

                    _Logger.Debug("Invoking method took {0} seconds.", elapsedTimeSpan1.TotalMilliseconds / 1000)

                    ' The output object is rendered as MOF text only for trace logging.
                    _Logger.Trace(_OutputParameters.GetText(TextFormat.Mof))

                    Return _OutputParameters
                Catch ex As ManagementException
                    Throw
                Catch ex As Exception
                    Throw
                Finally
                    ' Runs after the output object has been produced, so disposing the input clone
                    ' does not affect the returned result.
                    If _MethodParameters IsNot Nothing Then
                        _MethodParameters.Dispose()
                    End If
                End Try
            Else
                _Logger.Info("No method parameters supplied")

                _Logger.Debug("Invoking method {0} of class {1}.", methodName, methodClass)

                Dim _OutputParameters As ManagementBaseObject = _Object.InvokeMethod(methodName, Nothing, _Options)

                _Logger.Trace(_OutputParameters.GetText(TextFormat.Mof))

                Return _OutputParameters
            End If

        Catch ex As ManagementException
            ' The provider's Description property is added to the log text before the exception is
            ' rethrown unchanged.
            _Logger.DebugException( _
            "ManagementException on Execute Method: " & ex.ErrorInformation.Properties("Description").Value _
            , ex)
            Throw
        Catch ex As Exception
            _Logger.DebugException("Exception on Execute method.", ex)
            Throw
        Finally
            ' Disposes the class or instance fetched at the start; the returned output parameters
            ' are a separate object left to the caller.
            If _Object IsNot Nothing Then
                _Object.Dispose()
            End If
        End Try
    End Function

    ''' <summary><para>Get a <see cref="ManagementClass">ManagementClass</see> instance using a given class</para></summary>
    ''' <param name="objectClass">WMI Class to retrieve</param>
    ''' <returns><see cref="ManagementClass">ManagementClass</see> instance or NOTHING in case of error</returns>
    Public Function GetClassObject(ByVal objectClass As String) As ManagementClass
        _Logger.Debug("Called GetClassObject with objectClass = {0}.", objectClass)

        ' This check sits outside the Try, so a missing name reaches the caller as an exception,
        ' unlike later failures, which are logged and give Nothing.
        If String.IsNullOrEmpty(objectClass) Then
            _Logger.Error("Parameter objectClass not specified.")
            Throw New ArgumentNullException("objectClass")
        End If

        Try
            Dim _ObjectGetOptions As New ManagementNamedValueCollection

            _Logger.Debug("Creating ObjectGetOptions based on current context information.")

            If Context IsNot Nothing Then
                For Each _Value In Context
                    ' A Nothing value in Context makes ToString throw here, which ends in the
                    ' Catch and a Nothing result.
                    _Logger.Debug("Adding {0} with value {1} to ObjectGetOptions.", _Value.Key, _Value.Value.ToString)

                    _ObjectGetOptions.Add(_Value.Key, _Value.Value)
                Next
            End If

            _Logger.Debug("Get class {0}.", objectClass)

            ' A ManagementClass constructed from a path binds lazily, so a wrong class name
            ' usually surfaces on first use, such as in ExecuteMethod, rather than here.
            Dim _Object As New ManagementClass(_ManagementScope, New ManagementPath(objectClass), New ObjectGetOptions(_ObjectGetOptions))

            _Logger.Debug("Returning {0}.", _Object.ToString)

            Return _Object
        Catch ex As Exception
            _Logger.ErrorException("Exception on GetClassObject.", ex)
        End Try
    End Function

    ''' <summary><para>Get a <see cref="ManagementObject">ManagementObject</see> instance by a given path</para></summary>
    ''' <param name="objectPath">Path of the instance to retrieve</param>
    ''' <returns><see cref="ManagementObject">ManagementObject</see> istance or NOTHING in case of error</returns>
    Public Function GetInstance(ByVal objectPath As String) As ManagementObject
        _Logger.Debug("Called GetInstance with objectPath = {0}.", objectPath)

        If String.IsNullOrEmpty(objectPath) Then
            _Logger.Error("Parameter objectPath not specified.")
            Throw New ArgumentNullException("objectPath")
        End If

        Try
            Dim _ObjectGetOptions As New ManagementNamedValueCollection

            _Logger.Debug("Creating ObjectGetOptions based on current context information.")

            ' Same copy as in GetClassObject, skipped when Context is Nothing or empty.
            If Not IsNothing(Context) AndAlso (Context.Count > 0) Then

                For Each _Value In Context

                    _Logger.Debug("Adding {0} with value {1} to ObjectGetOptions.", _Value.Key, _Value.Value.ToString)

                    _ObjectGetOptions.Add(_Value.Key, _Value.Value)
                Next

            End If

            _Logger.Debug("Get instance of object {0}.", objectPath)

            Dim _Start As DateTime = DateTime.Now
            Dim _Object As New ManagementObject(_ManagementScope, New ManagementPath(objectPath), New ObjectGetOptions(_ObjectGetOptions))

            If Not IsNothing(_Object) Then
                ' Get forces retrieval now, so a missing instance fails inside this Try and yields
                ' Nothing instead of failing on first use.
                _Object.Get()
            End If

            Dim elapsedTimeSpan As TimeSpan = DateTime.Now - _Start
            _Logger.Debug("Getting instance took {0} seconds.", elapsedTimeSpan.TotalMilliseconds / 1000)


            _Logger.Debug("Returning {0}.", _Object.ToString)

            Return _Object
        Catch ex As Exception
            _Logger.ErrorException("Exception on GetInstance.", ex)
        End Try
    End Function

    Public Function CreateInstance(ByVal objectClass As String) As ManagementObject
        _Logger.Debug("Called CreateInstance with objectClass = {0}.", objectClass)

        Try
            ' Unlike GetClassObject, no Context options are applied; the class is built from the
            ' name alone and then moved into the current scope.
            Dim _ManagementClass As New ManagementClass(objectClass)
            _Logger.Debug("Current scope is {0}.", _ManagementScope.Path)

            'Set scope of management class
            _ManagementClass.Scope = _ManagementScope

            _Logger.Debug("Creating new instance of {0}.", _ManagementClass.ClassPath)

            ' The new instance exists only locally until it is saved with Put.
            Return _ManagementClass.CreateInstance
        Catch ex As Exception
            _Logger.ErrorException("Exception on CreateInstance.", ex)
        End Try
    End Function

    Public Function CreateInstance(ByVal objectClass As Object) As ManagementObject
        ' A Nothing argument fails here, before the Try, so it surfaces as a
        ' NullReferenceException rather than the ArgumentException below.
        _Logger.Debug("Called CreateInstance with objectClass = {0}.", objectClass.ToString)

      Try
         Dim _ManagementBaseObject As ManagementBaseObject

         _Logger.Debug("Casting object to ManagementBaseObject.")
         _ManagementBaseObject = TryCast(objectClass, ManagementBaseObject)

         If Not _ManagementBaseObject Is Nothing Then

            ' The source supplies only its class path and property values; the new instance is
            ' always created in this manager's scope.
            Dim _ManagementClass As ManagementClass = New ManagementClass(_ManagementBaseObject.ClassPath)
            'Set scope of management class
            _ManagementClass.Scope = _ManagementScope

            Dim _Object As ManagementObject = _ManagementClass.CreateInstance

            ' Each property is copied by name, e.g. a source with Name and State produces a new
            ' instance holding the same two values.
            For Each _Data As PropertyData In _ManagementBaseObject.Properties
               _Object(_Data.Name) = _Data.Value
            Next

            Return _Object

         End If
         _Logger.Debug("Unable to cast to ManagementBaseObject.")

         _Logger.Debug("Casting object to ManagementObject.")
         Dim _ManagementObject As ManagementObject = TryCast(objectClass, ManagementObject)

         If Not _ManagementObject Is Nothing Then
            Return _ManagementObject
         End If

      Catch ex As Exception
         _Logger.ErrorException("Exception on CreateInstance.", ex)
      End Try

        ' Reached when neither cast matches or any exception was caught inside the Try, so those
        ' failures all reach the caller as this ArgumentException.
        Throw New ArgumentException("Unable to create instance of the requested object class")
    End Function

#End Region
   
End Class
