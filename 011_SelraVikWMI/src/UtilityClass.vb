' Converts data between .NET objects and WMI management objects by reflection, and classifies WMI
' classes by name prefix. ConvertFromWMI builds a target through its parameterless constructor and
' fills each writable property from the WMI property of the same name, passing values through
' MapValueFromWMI. MapValueFromWMI recurses back into ConvertFromWMI for embedded objects and may
' switch to a sibling type named after the object's __class. ConvertObjectToWMIObject goes the
' other way, copying writable non-array properties into an existing WMI object through
' ConvertValueToWMIValue, which recurses for nested objects. Most mapping failures are logged and
' swallowed, so callers can get partly filled objects instead of exceptions.
Imports System.Management
Imports System.Reflection

Public NotInheritable Class UtilityClass

    Private Shared _Logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

    ''' <summary>
    ''' Matches the two prefixes case-insensitively, so "sms_sci_Component" gives True; a null name
    ''' throws ArgumentNullException.
    ''' </summary>
    Public Shared Function IsSiteControlClass(className As String) As Boolean
        If className Is Nothing Then Throw New ArgumentNullException("className")
        If className.StartsWith("SMS_SCI", StringComparison.OrdinalIgnoreCase) OrElse _
           className.StartsWith("SMS_SII", StringComparison.OrdinalIgnoreCase) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Reads the object's __CLASS system property and applies the name check; an empty class name
    ''' gives False, and a ManagementException while reading it makes the method return True.
    ''' </summary>
    Public Shared Function IsSiteControlClass(thisResultObject As ManagementObject) As Boolean
        If thisResultObject Is Nothing Then Throw New ArgumentNullException("thisResultObject")

        Try
            Dim sClass As String = thisResultObject("__CLASS").ToString
            If String.IsNullOrEmpty(sClass) Then Return False
            Return IsSiteControlClass(sClass)
        Catch ex As ManagementException
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Fills only the parameters that inParams declares, looking each name up with the dictionary's
    ''' own comparer; extra dictionary keys are ignored, and unmatched parameters keep their current
    ''' value.
    ''' </summary>
    Public Shared Sub MapParametersToParams(ByVal methodParameters As Dictionary(Of String, Object), ByRef inParams As ManagementBaseObject)
        If Not inParams Is Nothing Then

            For Each inParameter In inParams.Properties
                If methodParameters.ContainsKey(inParameter.Name) Then
                    inParameter.Value = methodParameters(inParameter.Name)
                    _Logger.Debug("Setting parameter {0} to {1}.", inParameter.Name, inParameter.Value)
                Else
                    _Logger.Debug("No value for parameter {0} supplied.", inParameter.Name)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Copies each writable, non-array property into the WMI property of the same name on
    ''' TargetObject.
    ''' </summary>
    Public Shared Sub ConvertObjectToWMIObject(SourceObject As Object, ByRef TargetObject As ManagementBaseObject)
        Dim sourceProperty As PropertyInfo
        Dim sValue As String

        For Each sourceProperty In SourceObject.GetType.GetProperties
            ' Array properties and read-only helper properties are not copied.
            If sourceProperty.PropertyType.IsArray OrElse Not sourceProperty.CanWrite Then
                ' Skip array properties
                sValue = "Test"
            Else
                ' VB passes the indexed WMI property ByRef by copy-in and copy-out, so the value
                ' assigned inside ConvertValueToWMIValue is written back into TargetObject.
                ConvertValueToWMIValue(sourceProperty.GetValue(SourceObject, Nothing), TargetObject(sourceProperty.Name))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Picks the conversion from the current type of the target slot: nested WMI objects recurse,
    ''' UInt32 slots coerce the source, and dates become DMTF strings.
    ''' </summary>
    Public Shared Sub ConvertValueToWMIValue(SourceValue As Object, ByRef TargetValue As Object)
        If TypeOf TargetValue Is ManagementBaseObject Then
            ConvertObjectToWMIObject(SourceValue, TargetValue)
        ElseIf TypeOf TargetValue Is UInt32 Then
            ' Convert.ToUInt32 throws OverflowException for negative or too-large sources, and
            ' nothing here catches it.
            TargetValue = Convert.ToUInt32(SourceValue)
        ElseIf TypeOf TargetValue Is DateTime OrElse _
               TypeOf SourceValue Is DateTime Then
            TargetValue = ManagementDateTimeConverter.ToDmtfDateTime(CDate(SourceValue))
        Else
            TargetValue = SourceValue
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing when WMIObject is Nothing; otherwise an object or typed array of TargetType.
    ''' </summary>
    Public Shared Function ConvertFromWMI(ByVal WMIObject As ManagementBaseObject, ByVal TargetType As Type) As Object
        _Logger.Trace("Converting WMI ManagementBaseObject to {0}.", TargetType.Name)

        If Not WMIObject Is Nothing Then
            If TargetType.IsArray Then
                ' We return an array
                Dim result As New ArrayList
                ' For an array target, the elements are read from the WMI property named after the
                ' element type, so a Foo() target reads WMIObject("Foo"); a missing value yields
                ' an empty typed array.
                If WMIObject.Item(TargetType.GetElementType.Name) IsNot Nothing Then
                    For Each element As ManagementBaseObject In CType(WMIObject.Item(TargetType.GetElementType.Name), IEnumerable)
                        result.Add(ConvertFromWMI(element, TargetType.GetElementType))
                    Next
                End If
                Return result.ToArray(TargetType.GetElementType)
            Else
                ' Needs a public parameterless constructor; without one GetConstructor returns
                ' Nothing and the Invoke call throws outside the try blocks.
                Dim targetObject As Object = CType(TargetType.GetConstructor(New Type() {}).Invoke(New Object() {}), Object)

                Try
                    _Logger.Trace("Mapping properties.")

                    For Each prop As PropertyInfo In targetObject.GetType.GetProperties
                        ' The per-property catch means a property that cannot be read or assigned
                        ' is logged and keeps its constructor default while mapping continues.
                        Try

                            If prop.CanWrite Then
                                _Logger.Trace("Mapping Property {0}.", prop.Name)

                                If IsNothing(WMIObject.Properties(prop.Name)) OrElse _
                                   IsNothing(WMIObject.Properties(prop.Name).Value) Then
                                    ' Skip this property.
                                    _Logger.Trace("Property is Nothing. Skipping further mapping on this property.")
                                ElseIf WMIObject.Properties(prop.Name).IsArray AndAlso _
                                       WMIObject.Properties(prop.Name) IsNot Nothing Then
                                    ' uint8 arrays arrive as Byte() and are assigned whole, not
                                    ' element by element.
                                    If WMIObject.Properties(prop.Name).Value.GetType Is GetType(Byte()) Then
                                        _Logger.Trace("Current property is an arary of byte.")
                                        ' Special case for Byte arary
                                        prop.SetValue(targetObject, WMIObject.Properties(prop.Name).Value, Nothing)
                                    Else
                                        _Logger.Trace("Property is an Array. Looping through elements.")
                                        Dim arrayItems As New ArrayList
                                        Dim originalValue As Object

                                        For Each value As Object In CType(WMIObject(prop.Name), IEnumerable)
                                            If originalValue Is Nothing Then originalValue = value

                                            ' Each element is mapped to the property's element
                                            ' type, and ToArray below builds an array of that
                                            ' exact type so SetValue accepts it.
                                            arrayItems.Add(MapValueFromWMI(value, prop.PropertyType.GetElementType))
                                        Next
                                        prop.SetValue(targetObject, arrayItems.ToArray(prop.PropertyType.GetElementType), Nothing)
                                    End If
                                Else
                                    Dim originalValue As Object = WMIObject.Item(prop.Name)
                                    prop.SetValue(targetObject, MapValueFromWMI(originalValue, prop.PropertyType), Nothing)
                                End If
                            End If
                        Catch ex As Exception
                            _Logger.DebugException("Exception mapping property " & prop.Name, ex)
                        End Try
                    Next
                Catch ex As Exception
                    _Logger.TraceException("Exception on ConvertFromWMI: " & ex.Message, ex)
                End Try

                Return targetObject
            End If
        Else

            _Logger.Error("No WMI object supplied. Skipping further processing.")
        End If

    End Function


    ''' <summary>
    ''' The order of checks matters: embedded objects first, then enum targets, so a UInt32 headed
    ''' for an enum is parsed rather than copied raw. Any exception leaves the result Nothing.
    ''' </summary>
    Public Shared Function MapValueFromWMI(ByVal Value As Object, ByVal Target As Type) As Object
        Dim targetValue As Object

        Try
            _Logger.Trace("Mapping Value from WMI. Source Type = {0}, TargetType = {1}", Value.GetType.Name, Target.Name)

            If TypeOf Value Is ManagementBaseObject Then
                ' Check if the WMI object is of the same type
                _Logger.Trace("Current Value is a ManagementBaseObject.")

                Dim realType As Type = Nothing
                ' When __class differs from the target name, a type with the WMI class name in the
                ' target's namespace is looked up, e.g. target MyNs.Base with __class Derived
                ' tries MyNs.Derived; Type.GetType returns Nothing if none is found.
                If Value.SystemProperties("__class").value <> Target.Name Then
                    ' The WMI Object specifies a different class.
                    Try
                        _Logger.Trace("WMI object Class {0} and Target object class {1} are not the same. Trying to find equivalent class.", Value.SystemProperties("__class").value, Target.Name)

                        realType = Type.GetType(String.Format("{0}.{1}", Target.Namespace, Value.SystemProperties("__class").value))
                    Catch ex As Exception
                        _Logger.TraceException("Exception while getting equivalent class. Message = {0}." & ex.Message, ex)
                    End Try
                End If

                ' Falls back to the requested type when no matching class exists.
                If IsNothing(realType) Then realType = Target

                _Logger.Trace("Mapping object.")
                ' The WMI object can be mapped to the target type.
                targetValue = ConvertFromWMI(CType(Value, ManagementBaseObject), realType)

            ElseIf Target.IsEnum Then
                ' Try to convert the object to an enum
                _Logger.Trace("Target Value is an Enum of {0}.", Target.Name)
                Dim sourceValue As Object
                If TypeOf Value Is UInt32 Then
                    ' Going through Int32 makes CStr give a plain number such as "2", which
                    ' Enum.Parse maps to the member with that value; values above Int32.MaxValue
                    ' overflow into the outer catch.
                    sourceValue = Convert.ToInt32(Value)
                Else
                    sourceValue = Value
                End If

                Try
                    ' First try to parse the innely value
                    targetValue = [Enum].Parse(Target, CStr(sourceValue))

                Catch ex As Exception
                    _Logger.Trace("Exception on parsing value {1} to enum type {0}.", Target.Name, Value.ToString)
                    _Logger.TraceException("Exception: " & ex.Message, ex)
                    ' An unparseable value is returned raw, so the later SetValue may fail and be
                    ' logged by ConvertFromWMI.
                    targetValue = Value
                End Try

            ElseIf TypeOf Value Is UInt32 Then
                ' Only an exact Integer target is converted; other targets get the UInt32
                ' unchanged.
                If Target.Equals(GetType(Integer)) Then
                    ' Integers are recognized as UInt32
                    _Logger.Trace("Converting UInt32 to Integer")
                    targetValue = Convert.ToInt32(Value)
                Else
                    targetValue = Value
                End If
            ElseIf TypeOf Value Is DateTime Or _
                   Target.IsEquivalentTo(GetType(DateTime)) Then
                ' Convert WMI DateTime object to .NET DateTime
                _Logger.Trace("Converting DmtfDateTime to DateTime.")
                ' Expects the value in DMTF text form, as WMI returns datetime properties.
                targetValue = ManagementDateTimeConverter.ToDateTime(CStr(Value))

            ElseIf TypeOf Value Is Boolean Then
                ' Integers are recognized as Boolean
                If Target.IsEquivalentTo(GetType(Integer)) Then
                    _Logger.Trace("Converting Boolean to Integer")
                    ' True becomes 1 and False becomes 0 for Integer targets.
                    targetValue = Convert.ToInt32(Value)
                Else
                    targetValue = Value
                End If

            Else
                ' Just try to assign the value.
                targetValue = Value
            End If
        Catch ex As Exception
            _Logger.TraceException("Exception on MapValueFromWMI: " & ex.Message, ex)
        End Try

        If Not IsNothing(targetValue) Then
            _Logger.Trace("Returning value: {0}.", targetValue.ToString)
        End If

        Return targetValue

    End Function


    Public Shared Function GetPropertiesWithAttribute(ByVal Entity As Type, ByVal Attribute As Type) As IEnumerable(Of PropertyInfo)
        _Logger.Trace("Called GetPropertiesWithAttribute for Entity {0} and Attribute {1}", Entity.Name, Attribute.Name)

        ' IsDefined with inherit False ignores attributes declared only on a base property; the
        ' query is lazy and runs when enumerated.
        Return From p In Entity.GetProperties
                Where p.IsDefined(Attribute, False)

    End Function

End Class
