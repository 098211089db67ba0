' View models for user administration: UserDetailsModel backs a single-user form and adds a
' computed Fullname, while UserListModel backs table rows rendered through the TableString
' template. Both take field labels from MDTResources keys and require Username.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web
Imports SelraVik.MDT.Web.MyRes
Imports System.Web.Mvc

Namespace Areas.Admin

    ''' <summary>
    ''' ID is not scaffolded, so generated forms show only the name fields and IsAdmin, and IsAdmin
    ''' has no resource label.
    ''' </summary>
    Public Class UserDetailsModel


        ''' <summary>
        ''' ID
        ''' </summary>
        <ScaffoldColumn(False)>
        <LocalizedDisplayNameAttribute("ID", NameResourceType:=GetType(MDTResources))>
        Public Property ID As Integer

        ''' <summary>
        ''' Username property
        ''' </summary>
        <Required>
        <LocalizedDisplayNameAttribute("Username", NameResourceType:=GetType(MDTResources))>
        Public Property Username As String

        ''' <summary>
        ''' Lastname property
        ''' </summary>
        <LocalizedDisplayNameAttribute("Lastname", NameResourceType:=GetType(MDTResources))>
        Public Property Lastname As String

        ''' <summary>
        ''' Firstname property
        ''' </summary>
        <LocalizedDisplayNameAttribute("Firstname", NameResourceType:=GetType(MDTResources))>
        Public Property Firstname As String

        ''' <summary>
        ''' Builds a display name from whichever name parts are present, last name first.
        ''' </summary>
        Public ReadOnly Property Fullname As String
            Get
                Dim result As String = String.Empty
                ' VB string comparison treats Nothing as empty, so a null name counts as missing
                ' here.
                If Lastname <> "" Then
                    If Firstname <> "" Then
                        ' Lastname Lee and Firstname Ana give "Lee, Ana".
                        result = Me.Lastname & ", " & Me.Firstname
                    Else
                        ' With only a last name, Lee gives Lee, with no trailing comma.
                        result = Me.Lastname
                    End If
                ElseIf Firstname <> "" Then
                    ' With only a first name, Ana gives Ana; with both missing, the empty string
                    ' set above is returned.
                    result = Me.Firstname
                End If
                Return result
            End Get

        End Property

        ''' <summary>
        ''' IsAdmin property
        ''' </summary>
        Public Property IsAdmin As Boolean

    End Class

    ''' <summary>
    ''' Same fields as UserDetailsModel but without Fullname; ID is a hidden input kept out of
    ''' scaffolded columns.
    ''' </summary>
    Public Class UserListModel
        ''' <summary>
        ''' ID
        ''' </summary>
        <ScaffoldColumn(False)>
        <HiddenInput()>
        <UIHint("TableString")>
        <LocalizedDisplayNameAttribute("ID", NameResourceType:=GetType(MDTResources))>
        Public Property ID As Integer

        ''' <summary>
        ''' Username property
        ''' </summary>
        <UIHint("TableString")>
        <Required>
        <LocalizedDisplayNameAttribute("Username", NameResourceType:=GetType(MDTResources))>
        Public Property Username As String

        ''' <summary>
        ''' Lastname property
        ''' </summary>
        <UIHint("TableString")>
        <LocalizedDisplayNameAttribute("Lastname", NameResourceType:=GetType(MDTResources))>
        Public Property Lastname As String

        ''' <summary>
        ''' Firstname property
        ''' </summary>
        <UIHint("TableString")>
        <LocalizedDisplayNameAttribute("Firstname", NameResourceType:=GetType(MDTResources))>
        Public Property Firstname As String

        ''' <summary>
        ''' IsAdmin property
        ''' </summary>
        Public Property IsAdmin As Boolean
    End Class

End Namespace
