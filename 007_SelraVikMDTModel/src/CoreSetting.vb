''' <summary>
''' Maps the CoreSetting entity, keyed by the pair Id and Type, with a required OSInstall string.
''' CreateCoreSetting supplies all three values because none of them is nullable in the model. The
''' two key setters report only a real change. OSInstall reports on every assignment and rejects
''' Nothing through SetValidValue(value, False).
''' </summary>
<Serializable(), _
 System.Runtime.Serialization.DataContractAttribute(IsReference:=True), _
 Global.System.Data.Objects.DataClasses.EdmEntityTypeAttribute(NamespaceName:="MDT2008TestModel", Name:="CoreSetting")> _
Public Class CoreSetting
    Inherits Global.System.Data.Objects.DataClasses.EntityObject
    #Region "Factory Method"
    '''<summary>
    ''' Create a new CoreSetting object.
    '''</summary>
    '''<param name="id">Initial value of the Id property.</param>
    '''<param name="type">Initial value of the Type property.</param>
    '''<param name="oSInstall">Initial value of the OSInstall property.</param>
    Public Shared Function CreateCoreSetting(ByVal id As Integer, ByVal type As String, ByVal oSInstall As String) As CoreSetting
        ' Id and Type together form the key, so two CoreSetting rows may share an Id as long as
        ' their Type differs.
        Dim newCoreSetting As CoreSetting = New CoreSetting()
        newCoreSetting.Id = id
        newCoreSetting.Type = type
        newCoreSetting.OSInstall = oSInstall
        Return newCoreSetting
    End Function
    #End Region
    #Region "Primitive Properties"
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Integer)
            If (Me._Id <> value) Then
                Me.ReportPropertyChanging("Id")
                Me._Id = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value)
                Me.ReportPropertyChanged("Id")
            End If
        End Set
    End Property
    Private _Id As Integer
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=True, IsNullable:=False), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property Type() As String
        Get
            Return Me._Type
        End Get
        Set(ByVal value As String)
            If (Me._Type <> value) Then
                Me.ReportPropertyChanging("Type")
                ' Type is a key part that must not be Nothing, so replacing an existing Type with
                ' Nothing makes SetValidValue throw a ConstraintException.
                Me._Type = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, False)
                Me.ReportPropertyChanged("Type")
            End If
        End Set
    End Property
    Private _Type As String
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <Global.System.Data.Objects.DataClasses.EdmScalarPropertyAttribute(EntityKeyProperty:=False, IsNullable:=False), _
     Global.System.Runtime.Serialization.DataMemberAttribute()> _
    Public Property OSInstall() As String
        Get
            Return Me._OSInstall
        End Get
        Set(ByVal value As String)
            ' There is no equality guard here, so CreateCoreSetting always reports OSInstall.
            ' Passing Nothing throws a ConstraintException from SetValidValue, even on a new
            ' object.
            Me.ReportPropertyChanging("OSInstall")
            Me._OSInstall = Global.System.Data.Objects.DataClasses.StructuralObject.SetValidValue(value, False)
            Me.ReportPropertyChanged("OSInstall")
        End Set
    End Property
    Private _OSInstall As String

    #End Region
End Class
