Imports System.ComponentModel
Imports System.Reflection

Namespace Global.SelraVik.Web
    ''' <summary>
    ''' A display name read from a resource class: the Shared property named by the resource name
    ''' on NameResourceType, so it follows the current UI culture.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Class Or AttributeTargets.Method Or AttributeTargets.Event)>
    Public Class LocalizedDisplayNameAttribute
        Inherits DisplayNameAttribute

        Private ReadOnly _ResourceName As String

        Public Sub New(ByVal ResourceName As String)
            _ResourceName = ResourceName
        End Sub

        Public Property NameResourceType As Type

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Dim Resource As PropertyInfo = NameResourceType.GetProperty(_ResourceName, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                Return Resource.GetValue(Nothing, Nothing)
            End Get
        End Property
    End Class
End Namespace
