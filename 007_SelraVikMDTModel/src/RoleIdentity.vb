' Maps the RoleIdentity entity, an integer key ID with an optional Role string, with change
' notifications around each write and no navigation properties.
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization

<Serializable()>
<DataContract(IsReference:=True)>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="RoleIdentity")>
Partial Public Class RoleIdentity
    Inherits EntityObject

    Private _ID As Integer
    Private _Role As String

    #Region "Factory Method"

    ''' <summary>
    ''' Role is nullable, so the factory needs only the key.
    ''' </summary>
    Public Shared Function CreateRoleIdentity(ByVal id As Integer) As RoleIdentity
        Dim identity As RoleIdentity = New RoleIdentity()
        identity.ID = id
        Return identity
    End Function

    #End Region
    #Region "Primitive Properties"

    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            ' Equal values are skipped, so an unchanged key raises no notifications.
            If (_ID <> value) Then
                ReportPropertyChanging("ID")
                _ID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("ID")
            End If
        End Set
    End Property

    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property Role() As String
        Get
            Return _Role
        End Get
        Set(ByVal value As String)
            ' No guard here, so the same value still reports a change; True lets Nothing through.
            ReportPropertyChanging("Role")
            _Role = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Role")
        End Set
    End Property

    #End Region
End Class
