''' <summary>
''' Represents one ADSite row of the MDT2008TestModel entity model as an Entity Framework
''' EntityObject, keyed by the string SiteName. CreateADSite fills the two members the model marks
''' non-nullable. Each setter wraps its write in ReportPropertyChanging and ReportPropertyChanged so
''' the change tracker and any listeners see the edit. StructuralObject.SetValidValue enforces the
''' nullability declared in the property's EdmScalarPropertyAttribute.
''' </summary>
<Serializable(), _
 System.Runtime.Serialization.DataContractAttribute(IsReference:=True), _
 Global.System.Data.Objects.DataClasses.EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="ADSite")> _
Public Class ADSite
    Inherits Global.System.Data.Objects.DataClasses.EntityObject
    #Region "Factory Method"
    '''<summary>
    ''' Create a new ADSite object.
    '''</summary>
    '''<param name="siteName">Initial value of the SiteName property.</param>
    '''<param name="hide">Initial value of the Hide property.</param>
    Public Shared Function CreateADSite(ByVal siteName As String, ByVal hide As Boolean) As ADSite
        ' Only SiteName and Hide are required by the model, so Location and Description stay
        ' Nothing until assigned. The assignments go through the property setters so that
        ' nullability checks and change reporting still apply.
        Dim newADSite As ADSite = New ADSite()
        newADSite.SiteName = siteName
        newADSite.Hide = hide
        Return newADSite
    End Function
    #End Region
    #Region "Primitive Properties"
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property SiteName() As String
        Get
            Return Me._SiteName
        End Get
        Set(ByVal value As String)
            ' An unchanged key reports nothing, because Entity Framework does not allow the key of
            ' an attached entity to change. VB treats Nothing as equal to Nothing here, so
            ' CreateADSite(Nothing, ...) leaves the key Nothing and never reaches SetValidValue.
            If (Me._SiteName <> value) Then
                Me.ReportPropertyChanging("SiteName")
                ' False marks the value non-nullable, so SetValidValue throws a
                ' ConstraintException if the value is Nothing.
                Me._SiteName = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, False)
                Me.ReportPropertyChanged("SiteName")
            End If
        End Set
    End Property
    Private _SiteName As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Location() As String
        Get
            Return Me._Location
        End Get
        Set(ByVal value As String)
            ' Unlike the key, this setter has no equality guard, so assigning the same Location
            ' again still reports the property as changed.
            Me.ReportPropertyChanging("Location")
            Me._Location = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Location")
        End Set
    End Property
    Private _Location As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=False), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Hide() As Boolean
        Get
            Return Me._Hide
        End Get
        Set(ByVal value As Boolean)
            Me.ReportPropertyChanging("Hide")
            ' Boolean is a value type, so this one-argument overload has nothing to null-check and
            ' returns the value as given.
            Me._Hide = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("Hide")
        End Set
    End Property
    Private _Hide As Boolean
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
            Me.ReportPropertyChanging("Description")
            Me._Description = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Description")
        End Set
    End Property
    Private _Description As String
    #End Region
End Class
