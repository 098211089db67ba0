''' <summary>
''' Holds one Application row of MDT2008TestModel, keyed by the string ApplicationID, with seven
''' optional strings and two nullable Boolean flags. CreateApplication sets only the key, because
''' every other member is nullable in the model and starts as Nothing. Each setter wraps its write
''' in ReportPropertyChanging and ReportPropertyChanged, naming the property. Each value passes
''' through StructuralObject.SetValidValue, so the nullability in the attribute is enforced at
''' assignment time.
''' </summary>
<Serializable(), _
 System.Runtime.Serialization.DataContractAttribute(IsReference:=True), _
 Global.System.Data.Objects.DataClasses.EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="Application")> _
Public Class Application
    Inherits Global.System.Data.Objects.DataClasses.EntityObject
    #Region "Factory Method"
    '''<summary>
    ''' Create a new Application object.
    '''</summary>
    '''<param name="applicationID">Initial value of the ApplicationID property.</param>
    Public Shared Function CreateApplication(ByVal applicationID As String) As Application
        ' The key is the only required value. CreateApplication(Nothing) does not raise a
        ' ConstraintException, because the new field is already Nothing and the setter's equality
        ' guard skips the write.
        Dim newApplication As Application = New Application()
        newApplication.ApplicationID = applicationID
        Return newApplication
    End Function
    #End Region
    #Region "Primitive Properties"
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property ApplicationID() As String
        Get
            Return Me._ApplicationID
        End Get
        Set(ByVal value As String)
            ' An unchanged key is skipped, so assigning the same ApplicationID again on an
            ' attached entity reports no key change, which Entity Framework would reject.
            If (Me._ApplicationID <> value) Then
                Me.ReportPropertyChanging("ApplicationID")
                ' With isNullable False, changing an existing key to Nothing makes SetValidValue
                ' throw a ConstraintException.
                Me._ApplicationID = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, False)
                Me.ReportPropertyChanged("ApplicationID")
            End If
        End Set
    End Property
    Private _ApplicationID As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Name() As String
        Get
            Return Me._Name
        End Get
        Set(ByVal value As String)
            ' Name and the other optional strings pass True, so Nothing is stored as it is. The
            ' reports fire even when the new value equals the old one.
            Me.ReportPropertyChanging("Name")
            Me._Name = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Name")
        End Set
    End Property
    Private _Name As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property ShortName() As String
        Get
            Return Me._ShortName
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("ShortName")
            Me._ShortName = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("ShortName")
        End Set
    End Property
    Private _ShortName As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Version() As String
        Get
            Return Me._Version
        End Get
        Set(ByVal value As String)
            ' Version is a free string rather than a System.Version, so no format or ordering is
            ' checked.
            Me.ReportPropertyChanging("Version")
            Me._Version = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Version")
        End Set
    End Property
    Private _Version As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Publisher() As String
        Get
            Return Me._Publisher
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("Publisher")
            Me._Publisher = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Publisher")
        End Set
    End Property
    Private _Publisher As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Language() As String
        Get
            Return Me._Language
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("Language")
            Me._Language = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("Language")
        End Set
    End Property
    Private _Language As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property CommandLine() As String
        Get
            Return Me._CommandLine
        End Get
        Set(ByVal value As String)
            ' CommandLine and WorkingDirectory are stored exactly as given, because SetValidValue
            ' checks only nullability, not content or length.
            Me.ReportPropertyChanging("CommandLine")
            Me._CommandLine = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("CommandLine")
        End Set
    End Property
    Private _CommandLine As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property WorkingDirectory() As String
        Get
            Return Me._WorkingDirectory
        End Get
        Set(ByVal value As String)
            Me.ReportPropertyChanging("WorkingDirectory")
            Me._WorkingDirectory = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, True)
            Me.ReportPropertyChanged("WorkingDirectory")
        End Set
    End Property
    Private _WorkingDirectory As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property enable() As Global.System.Nullable(Of Boolean)
        Get
            Return Me._enable
        End Get
        Set(ByVal value As Global.System.Nullable(Of Boolean))
            ' The property names enable and hide are lowercase. The strings passed to
            ' ReportPropertyChanging and ReportPropertyChanged must match them exactly, because
            ' the change tracker resolves them against the model's member names.
            Me.ReportPropertyChanging("enable")
            ' Nullable(Of Boolean) has three states: True, False, or Nothing when no value is
            ' stored. SetValidValue returns the value unchanged.
            Me._enable = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("enable")
        End Set
    End Property
    Private _enable As Global.System.Nullable(Of Boolean)
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=True), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property hide() As Global.System.Nullable(Of Boolean)
        Get
            Return Me._hide
        End Get
        Set(ByVal value As Global.System.Nullable(Of Boolean))
            Me.ReportPropertyChanging("hide")
            ' As with enable, Nothing is distinct from False here, so code that must tell the two
            ' apart should check HasValue.
            Me._hide = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value)
            Me.ReportPropertyChanged("hide")
        End Set
    End Property
    Private _hide As Global.System.Nullable(Of Boolean)
    #End Region
End Class
