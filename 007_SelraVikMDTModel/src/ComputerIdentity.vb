''' <summary>
''' Maps the ComputerIdentity entity of MDT2008TestModel, which has an integer ID key, five optional
''' strings and no navigation properties. CreateComputerIdentity sets only ID. The key setter
''' reports only a real change. Each optional string setter reports on every assignment and accepts
''' Nothing through SetValidValue(value, True).
''' </summary>
<Serializable(), _
 System.Runtime.Serialization.DataContractAttribute(IsReference:=True), _
 Global.System.Data.Objects.DataClasses.EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="ComputerIdentity")> _
Public Class ComputerIdentity
    Inherits Global.System.Data.Objects.DataClasses.EntityObject
    #Region "Factory Method"
    '''<summary>
    ''' Create a new ComputerIdentity object.
    '''</summary>
    '''<param name="id">Initial value of the ID property.</param>
    Public Shared Function CreateComputerIdentity(ByVal id As Integer) As ComputerIdentity
        ' An Integer key starts at 0, so CreateComputerIdentity(0) skips the ID setter body
        ' entirely. Any other id is reported as a change on the still-detached object.
        Dim newComputerIdentity As ComputerIdentity = New ComputerIdentity()
        newComputerIdentity.ID = id
        Return newComputerIdentity
    End Function
    #End Region
    #Region "Primitive Properties"
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property ID() As Integer
        Get
            Return Me._ID
        End Get
        Set(ByVal value As Integer)
            ' The guard keeps a repeated assignment of the same ID from being reported, which the
            ' change tracker would otherwise treat as an attempt to change the key.
            If (Me._ID <> value) Then
                Me.ReportPropertyChanging("ID")
                Me._ID = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("ID")
            End If
        End Set
    End Property
    Private _ID As Integer
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            ' Description, like the other optional strings, is reported on every assignment, so
            ' assigning an unchanged value still marks it modified.
            Me.ReportPropertyChanging("Description")
            Me._Description = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property AssetTag() As String
        Get
            Return Me._AssetTag
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("AssetTag")
            ' Strings are stored as given, with no trimming, case folding or format check. In this
            ' object, the same tag written in a different case is a different value.
            Me._AssetTag = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("AssetTag")
        End Set
    End Property
    Private _AssetTag As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property UUID() As String
        Get
            Return Me._UUID
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("UUID")
            ' UUID is kept as text rather than a Guid, so its format is not validated here.
            Me._UUID = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("UUID")
        End Set
    End Property
    Private _UUID As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property SerialNumber() As String
        Get
            Return Me._SerialNumber
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("SerialNumber")
            Me._SerialNumber = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("SerialNumber")
        End Set
    End Property
    Private _SerialNumber As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property MacAddress() As String
        Get
            Return Me._MacAddress
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("MacAddress")
            ' MacAddress is also a plain string, so separators and case are kept exactly as
            ' supplied.
            Me._MacAddress = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("MacAddress")
        End Set
    End Property
    Private _MacAddress As String
    #End Region
End Class
