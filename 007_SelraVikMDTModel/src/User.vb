Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

''' <summary>
''' Entity tracked by an Entity Framework ObjectContext. IsReference set to True makes the data
''' contract serializer write each object once and refer back to it afterwards, so a graph that
''' reaches the same User again through its role links is neither duplicated nor looped.
''' </summary>
<Serializable()>
<EdmEntityType(NamespaceName:="MDT2008TestModel", Name:="User")>
<DataContract(IsReference:=True)>
Public Class User
    Inherits EntityObject

#Region "Factory Method"

    ''' <summary>
    ''' Create a new User object.
    ''' </summary>
    ''' <param name="id">Initial value of the ID property.</param>
    Public Shared Function CreateUser(id As Integer) As User
        ' Only the key is set. Every other property starts as Nothing, which each of them accepts
        ' because all are nullable in the model.
        Dim newUser = New User()
        newUser.ID = id
        Return newUser
    End Function

#End Region
#Region "Primitive Properties"

    ''' <summary>
    ''' There are no comments for Property ID in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=True, IsNullable:=False)>
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            ' The equality check means assigning the current key again raises no change
            ' notifications. Entity Framework rejects a reported change to a key property once the
            ' entity is attached, so only a real key change ever reaches it.
            If (_ID <> value) Then
                ReportPropertyChanging("ID")
                _ID = StructuralObject.SetValidValue(value)
                ReportPropertyChanged("ID")
            End If
        End Set
    End Property
    Private _ID As Integer

    ''' <summary>
    ''' There are no comments for Property Username in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(value As String)
            ' Unlike ID, this setter reports a change even when the new value equals the old one.
            ' Any assignment therefore marks the property modified, and it is written on
            ' SaveChanges. The same holds for every setter below.
            ReportPropertyChanging("Username")
            ' Passing True lets Nothing through. With False, SetValidValue would throw a
            ' ConstraintException for Nothing.
            _Username = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Username")
        End Set
    End Property
    Private _Username As String

    ''' <summary>
    ''' There are no comments for Property Firstname in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Firstname As String
        Get
            Return _Firstname
        End Get
        Set(value As String)
            ReportPropertyChanging("Firstname")
            _Firstname = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Firstname")
        End Set
    End Property
    Private _Firstname As String

    ''' <summary>
    ''' There are no comments for Property Lastname in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property Lastname As String
        Get
            Return _Lastname
        End Get
        Set(value As String)
            ReportPropertyChanging("Lastname")
            _Lastname = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Lastname")
        End Set
    End Property
    Private _Lastname As String

    ''' <summary>
    ''' There are no comments for Property IsAdmin in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property IsAdmin As Nullable(Of Boolean)
        Get
            ' This property has three states: True, False and Nothing. Nothing is not False, so
            ' every reader must decide how to treat it. The same applies to the other Nullable(Of
            ' Boolean) properties.
            Return _IsAdmin
        End Get
        Set(value As Nullable(Of Boolean))
            ReportPropertyChanging("IsAdmin")
            _IsAdmin = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsAdmin")
        End Set
    End Property
    Private _IsAdmin As Nullable(Of Boolean)

    ''' <summary>
    ''' There are no comments for Property Name in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            ReportPropertyChanging("Name")
            _Name = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Name")
        End Set
    End Property
    Private _Name As String

    ''' <summary>
    ''' There are no comments for Property CreationDate in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property CreationDate As Nullable(Of Date)
        Get
            Return _CreationDate
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("CreationDate")
            _CreationDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("CreationDate")
        End Set
    End Property
    Private _CreationDate As Nullable(Of Date)

    ''' <summary>
    ''' There are no comments for Property email in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property email As String
        Get
            Return _email
        End Get
        Set(value As String)
            ReportPropertyChanging("email")
            _email = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("email")
        End Set
    End Property
    Private _email As String

    ''' <summary>
    ''' There are no comments for Property Password in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            ReportPropertyChanging("Password")
            ' The string is stored and persisted exactly as assigned, because nothing in this
            ' setter alters it. As a DataMember, it is also included whenever a User is serialized
            ' through a data contract.
            _Password = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Password")
        End Set
    End Property
    Private _Password As String

    ''' <summary>
    ''' There are no comments for Property PasswordQuestion in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property PasswordQuestion As String
        Get
            Return _PasswordQuestion
        End Get
        Set(value As String)
            ReportPropertyChanging("PasswordQuestion")
            _PasswordQuestion = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("PasswordQuestion")
        End Set
    End Property
    Private _PasswordQuestion As String

    ''' <summary>
    ''' There are no comments for Property PasswordAnswer in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property PasswordAnswer As String
        Get
            Return _PasswordAnswer
        End Get
        Set(value As String)
            ReportPropertyChanging("PasswordAnswer")
            ' Like Password, this is kept exactly as assigned and is part of the data contract.
            _PasswordAnswer = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("PasswordAnswer")
        End Set
    End Property
    Private _PasswordAnswer As String

    ''' <summary>
    ''' There are no comments for Property IsApproved in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property IsApproved As Nullable(Of Boolean)
        Get
            Return _IsApproved
        End Get
        Set(value As Nullable(Of Boolean))
            ReportPropertyChanging("IsApproved")
            _IsApproved = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsApproved")
        End Set
    End Property
    Private _IsApproved As Nullable(Of Boolean)

    ''' <summary>
    ''' There are no comments for Property LastActivityDate in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property LastActivityDate As Nullable(Of Date)
        Get
            Return _LastActivityDate
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("LastActivityDate")
            _LastActivityDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("LastActivityDate")
        End Set
    End Property
    Private _LastActivityDate As Nullable(Of Date)

    ''' <summary>
    ''' There are no comments for Property LastLoginDate in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property LastLoginDate As Nullable(Of Date)
        Get
            Return _LastLoginDate
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("LastLoginDate")
            _LastLoginDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("LastLoginDate")
        End Set
    End Property
    Private _LastLoginDate As Nullable(Of Date)

    ''' <summary>
    ''' There are no comments for Property LastPasswordChangedDate in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property LastPasswordChangedDate As Nullable(Of Date)
        Get
            Return _LastPasswordChangedDate
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("LastPasswordChangedDate")
            _LastPasswordChangedDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("LastPasswordChangedDate")
        End Set
    End Property
    Private _LastPasswordChangedDate As Nullable(Of Date)

    ''' <summary>
    ''' There are no comments for Property IsOnline in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property IsOnline As Nullable(Of Boolean)
        Get
            Return _IsOnline
        End Get
        Set(value As Nullable(Of Boolean))
            ReportPropertyChanging("IsOnline")
            _IsOnline = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsOnline")
        End Set
    End Property
    Private _IsOnline As Nullable(Of Boolean)

    ''' <summary>
    ''' There are no comments for Property IsLockedOut in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property IsLockedOut As Nullable(Of Boolean)
        Get
            Return _IsLockedOut
        End Get
        Set(value As Nullable(Of Boolean))
            ' LockedOutDate is a separate column. Changing this flag neither sets nor clears it,
            ' so callers must keep the two consistent themselves.
            ReportPropertyChanging("IsLockedOut")
            _IsLockedOut = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsLockedOut")
        End Set
    End Property
    Private _IsLockedOut As Nullable(Of Boolean)

    ''' <summary>
    ''' There are no comments for Property LockedOutDate in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property LockedOutDate As Nullable(Of Date)
        Get
            Return _LockedOutDate
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("LockedOutDate")
            _LockedOutDate = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("LockedOutDate")
        End Set
    End Property
    Private _LockedOutDate As Nullable(Of Date)

    ''' <summary>
    ''' There are no comments for Property FailedPasswordAttemptCount in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property FailedPasswordAttemptCount As Nullable(Of Integer)
        Get
            Return _FailedPasswordAttemptCount
        End Get
        Set(value As Nullable(Of Integer))
            ' This count and FailedPasswordAttemptWindowStart are independent columns. Setting one
            ' never touches the other, so code that resets or starts a window has to assign both.
            ' A count of Nothing is not the same value as zero.
            ReportPropertyChanging("FailedPasswordAttemptCount")
            _FailedPasswordAttemptCount = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("FailedPasswordAttemptCount")
        End Set
    End Property
    Private _FailedPasswordAttemptCount As Nullable(Of Integer)

    ''' <summary>
    ''' There are no comments for Property FailedPasswordAttemptWindowStart in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property FailedPasswordAttemptWindowStart As Nullable(Of Date)
        Get
            Return _FailedPasswordAttemptWindowStart
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("FailedPasswordAttemptWindowStart")
            _FailedPasswordAttemptWindowStart = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("FailedPasswordAttemptWindowStart")
        End Set
    End Property
    Private _FailedPasswordAttemptWindowStart As Nullable(Of Date)

    ''' <summary>
    ''' There are no comments for Property FailedPasswordAnswerAttemptCount in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property FailedPasswordAnswerAttemptCount As Nullable(Of Integer)
        Get
            Return _FailedPasswordAnswerAttemptCount
        End Get
        Set(value As Nullable(Of Integer))
            ' This count is paired with FailedPasswordAnswerAttemptWindowStart in the same way.
            ' Neither setter updates the other.
            ReportPropertyChanging("FailedPasswordAnswerAttemptCount")
            _FailedPasswordAnswerAttemptCount = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("FailedPasswordAnswerAttemptCount")
        End Set
    End Property
    Private _FailedPasswordAnswerAttemptCount As Nullable(Of Integer)

    ''' <summary>
    ''' There are no comments for Property FailedPasswordAnswerAttemptWindowStart in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property FailedPasswordAnswerAttemptWindowStart As Nullable(Of Date)
        Get
            Return _FailedPasswordAnswerAttemptWindowStart
        End Get
        Set(value As Nullable(Of Date))
            ReportPropertyChanging("FailedPasswordAnswerAttemptWindowStart")
            _FailedPasswordAnswerAttemptWindowStart = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("FailedPasswordAnswerAttemptWindowStart")
        End Set
    End Property
    Private _FailedPasswordAnswerAttemptWindowStart As Nullable(Of Date)

    ''' <summary>
    ''' There are no comments for Property LastModified in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property LastModified As Nullable(Of Date)
        Get
            Return _LastModified
        End Get
        Set(value As Nullable(Of Date))
            ' No other setter in this class touches this value. It changes only when assigned
            ' explicitly.
            ReportPropertyChanging("LastModified")
            _LastModified = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("LastModified")
        End Set
    End Property
    Private _LastModified As Nullable(Of Date)

    ''' <summary>
    ''' There are no comments for Property Comment in the schema.
    ''' </summary>
    <DataMember()>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    Public Property Comment As String
        Get
            Return _Comment
        End Get
        Set(value As String)
            ReportPropertyChanging("Comment")
            _Comment = StructuralObject.SetValidValue(value, True)
            ReportPropertyChanged("Comment")
        End Set
    End Property
    Private _Comment As String

    ''' <summary>
    ''' There are no comments for Property IsAnonymous in the schema.
    ''' </summary>
    <EdmScalarProperty(EntityKeyProperty:=False, IsNullable:=True)>
    <DataMember()>
    Public Property IsAnonymous As Nullable(Of Boolean)
        Get
            Return _IsAnonymous
        End Get
        Set(value As Nullable(Of Boolean))
            ReportPropertyChanging("IsAnonymous")
            _IsAnonymous = StructuralObject.SetValidValue(value)
            ReportPropertyChanged("IsAnonymous")
        End Set
    End Property
    Private _IsAnonymous As Nullable(Of Boolean)

#End Region

#Region "Navigation Properties"

    ''' <summary>
    ''' No Metadata Documentation available.
    ''' </summary>
    <XmlIgnore()>
    <SoapIgnore()>
    <DataMember()>
    <EdmRelationshipNavigationProperty("MDT2008TestModel", "FK_Users_AccessRoles_Users", "Users_AccessRoles")>
    Public Property Users_AccessRoles As EntityCollection(Of AccessRoleMember)
        Get
            ' XmlIgnore and SoapIgnore keep this collection out of XML and SOAP serialization,
            ' while DataMember still includes it for data contracts. The relationship and role
            ' names must match the model metadata exactly, because a mismatch fails only at run
            ' time. The RelationshipManager creates the collection on first access, so this getter
            ' does not return Nothing.
            Return DirectCast(Me, IEntityWithRelationships).RelationshipManager.GetRelatedCollection(Of AccessRoleMember)("MDT2008TestModel.FK_Users_AccessRoles_Users", "Users_AccessRoles")
        End Get
        Set(value As EntityCollection(Of AccessRoleMember))
            ' Nothing is ignored and the current collection stays in place. The setter exists so
            ' that a deserializer can hand in a collection it has already built.
            If (value IsNot Nothing) Then
                DirectCast(Me, IEntityWithRelationships).RelationshipManager.InitializeRelatedCollection(Of AccessRoleMember)("MDT2008TestModel.FK_Users_AccessRoles_Users", "Users_AccessRoles", value)
            End If
        End Set
    End Property

#End Region
End Class
