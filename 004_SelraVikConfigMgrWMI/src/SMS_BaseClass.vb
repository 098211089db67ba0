Imports System.ComponentModel.DataAnnotations
Imports System.Web.Script.Serialization
Imports SelraVik.WMI

''' <summary>
''' The base class for all configmgr classes.
''' </summary>
Public Class SMS_BaseClass

    ''' <summary>
    ''' Indicates whether the class includes entries flagges as Lazy.
    ''' </summary>
    <ScriptIgnore()>
    Public ReadOnly Property HasLazy As Boolean
        Get
            ' True when at least one property carries Lazy; the reflection runs again on every
            ' call.
            If LazyProperties.Count > 0 Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns all key properties.
    ''' </summary>
    <ScriptIgnore()>
    Public ReadOnly Property Keys As IEnumerable(Of Reflection.PropertyInfo)
        Get
            ' Me.GetType is the runtime type, so subclass properties are included; nothing is
            ' cached between calls.
            Return UtilityClass.GetPropertiesWithAttribute(Me.GetType, GetType(KeyAttribute))
        End Get
    End Property


    ''' <summary>
    ''' Returns all lazy properties.
    ''' </summary>
    ''' <remarks>When requesting data from WMI, lazy properties like the scheduling token are usually get excluded. 
    ''' If required, all lazy properties can be included by adding '-Lazy" to the request. It may take longer than 
    ''' the standard request which is why lazy properties are not included by default.</remarks>
    <ScriptIgnore()>
    Public ReadOnly Property LazyProperties As IEnumerable(Of Reflection.PropertyInfo)
        Get
            ' ScriptIgnore on these helpers keeps them out of JavaScriptSerializer output, so
            ' they never show as data fields.
            Return UtilityClass.GetPropertiesWithAttribute(Me.GetType, GetType(LazyAttribute))
        End Get
    End Property
End Class
