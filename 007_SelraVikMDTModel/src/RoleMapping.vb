' Maps the RoleMapping entity, whose key is the pair RoleID and ARPName, with no other columns or
' relationships. The factory takes both key parts, and each key setter notifies only when the
' value changes.
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization

<Serializable()>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="RoleMapping")>
<DataContract(IsReference:=True)>
Partial Public Class RoleMapping
    Inherits EntityObject

    Private _RoleID As Integer
    Private _ARPName As String

    #Region "Factory Method"

    ''' <summary>
    ''' Both arguments are required key parts, and ARPName must not be Nothing.
    ''' </summary>
    Public Shared Function CreateRoleMapping(ByVal roleID As Integer, ByVal aRPName As String) As RoleMapping
        Dim mapping As RoleMapping = New RoleMapping()
        mapping.RoleID = roleID
        mapping.ARPName = aRPName
        Return mapping
    End Function

    #End Region
    #Region "Primitive Properties"

    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    Public Property RoleID() As Integer
        Get
            Return _RoleID
        End Get
        Set(ByVal value As Integer)
            ' The guard skips notification when RoleID is given its current value.
            If (_RoleID <> value) Then
                ReportPropertyChanging("RoleID")
                _RoleID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("RoleID")
            End If
        End Set
    End Property

    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    Public Property ARPName() As String
        Get
            Return _ARPName
        End Get
        Set(ByVal value As String)
            If (_ARPName <> value) Then
                ReportPropertyChanging("ARPName")
                ' False makes SetValidValue reject Nothing, matching the non-nullable key column.
                _ARPName = StructuralObject.SetValidValue(value, False)
                ReportPropertyChanged("ARPName")
            End If
        End Set
    End Property

    #End Region
End Class
