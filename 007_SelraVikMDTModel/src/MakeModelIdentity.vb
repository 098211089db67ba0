' Maps the MakeModelIdentity entity: an integer key ID with optional Make and Model strings and no
' relationships. The factory sets only the key, and each setter reports the change around the
' write so the tracker records it.
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization

<Serializable()>
<DataContract(IsReference:=True)>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="MakeModelIdentity")>
Partial Public Class MakeModelIdentity
    Inherits EntityObject

    Private _ID As Integer
    Private _Make As String
    Private _Model As String

    #Region "Factory Method"

    ''' <summary>
    ''' Make and Model are nullable, so only ID is required here.
    ''' </summary>
    Public Shared Function CreateMakeModelIdentity(ByVal id As Integer) As MakeModelIdentity
        Dim identity As MakeModelIdentity = New MakeModelIdentity()
        identity.ID = id
        Return identity
    End Function

    #End Region
    #Region "Primitive Properties"

    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    <DataMember()>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            ' Skipping an unchanged ID avoids raising key-change notifications.
            If (_ID <> value) Then
                ReportPropertyChanging("ID")
                _ID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("ID")
            End If
        End Set
    End Property

    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Make() As String
        Get
            Return _Make
        End Get
        Set(ByVal value As String)
            ' Every assignment reports a change, even to the same text; True accepts Nothing.
            ReportPropertyChanging("Make")
            _Make = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Make")
        End Set
    End Property

    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property Model() As String
        Get
            Return _Model
        End Get
        Set(ByVal value As String)
            ' Set independently of Make; neither setter reads or checks the other.
            ReportPropertyChanging("Model")
            _Model = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Model")
        End Set
    End Property

    #End Region
End Class
