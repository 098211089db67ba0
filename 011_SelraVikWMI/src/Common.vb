' Provides a marker attribute for properties and a serializable string-keyed dictionary of named
' values, whose indexer assignment stores a value whether or not the name already exists.
Imports System.Collections.Generic
Imports NLog

<System.AttributeUsage(System.AttributeTargets.Property)> _
Public Class LazyAttribute
    Inherits System.Attribute
End Class

Namespace Core
<Serializable()> _
Public Class SerializableNamedValueDictionary
   Inherits Dictionary(Of String, Object)

   Sub New()

   End Sub

   ''' <summary>
   ''' Deserializing the Dictionary base goes through this constructor, so without it a serialized
   ''' instance could not be read back.
   ''' </summary>
   Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
   End Sub

   Public Sub New(ByVal comparer As System.Collections.Generic.IEqualityComparer(Of String))
      MyBase.New(comparer)
   End Sub

   Default Public Shadows Property Item(ByVal propertyName As String) As Object
      Get
         ' Reading a name that is not present throws KeyNotFoundException, as the base indexer
         ' does.
         Return MyBase.Item(propertyName)
      End Get
      Set(ByVal value As Object)
         Try
            MyBase.Item(propertyName) = value
         Catch e As KeyNotFoundException
            Me.Add(propertyName, value)
         End Try
      End Set
   End Property

End Class
End Namespace
