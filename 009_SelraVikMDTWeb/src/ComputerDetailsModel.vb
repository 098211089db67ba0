' Models for listing and editing computer records, with captions looked up by key in the
' MDTResources resource class. The IIdentity members give each record a type label and a display
' name, and that name falls back to the numeric ID when there is no description. Validation
' attributes check the identifier fields and the MAC address format, with error texts from
' ValidationStrings. Both the list and the detail models carry an AccessLevelSet for the view.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports SelraVik.Web

''' <summary>
''' Model class to display the list of computers.
''' </summary>
Public Class ComputerDetailsListModel
    ''' <summary>
    ''' The list model holds only the access levels and no collection of computers.
    ''' </summary>
    Public Property AccessLevelSet As AccessLevelSet
End Class

''' <summary>
''' Model class to display/edit Database computer details.
''' </summary>
''' <remarks></remarks>
Public Class ComputerDetailsModel
    Implements IIdentity


    ''' <summary>
    ''' HiddenInput makes editors post the ID back as a hidden field, and ScaffoldColumn(False)
    ''' leaves it out of scaffolded display and editor templates.
    ''' </summary>
    <HiddenInput()>
    <LocalizedDisplayName("ID", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public Property ID As Integer Implements IIdentity.ID

    <LocalizedDisplayName("Type", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public ReadOnly Property Type As String Implements IIdentity.Type
        Get
            Return MyRes.MDTResources.Computer
        End Get
    End Property

    <LocalizedDisplayName("Name", NameResourceType:=GetType(MyRes.MDTResources))>
    <ScaffoldColumn(False)>
    Public ReadOnly Property Name As String Implements IIdentity.Name
        Get
            ' VB string comparison treats Nothing as equal to "", so a missing Description also
            ' falls through to the ID.
            If Description <> "" Then
                Return Description
            End If
            ' The Integer ID is converted implicitly to text, so ID 42 yields "42".
            Return ID
        End Get
    End Property

    <LocalizedDisplayName("Description", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property Description As String

    ''' <summary>
    ''' The rule names all four identifier properties, AssetTag, SerialNumber, MacAddress and UUID,
    ''' though it is attached to AssetTag only.
    ''' </summary>
    <LocalizedDisplayName("AssetTag", NameResourceType:=GetType(MyRes.MDTResources))>
    <MinOneOfMany({"AssetTag", "SerialNumber", "MacAddress", "UUID"}, ErrorMessageResourceName:="MinOneOfMany", ErrorMessageResourceType:=GetType(MyRes.ValidationStrings))>
    Public Property AssetTag As String

    <LocalizedDisplayName("UUID", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property UUID As String

    <LocalizedDisplayName("SerialNumber", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property SerialNumber As String

    <MacAddressValidation(ErrorMessageResourceName:="NoValidMAC", ErrorMessageResourceType:=GetType(MyRes.ValidationStrings))>
    <LocalizedDisplayName("MacAddress", NameResourceType:=GetType(MyRes.MDTResources))>
    Public Property MacAddress As String

    Public Property AccessLevelSet As AccessLevelSet
End Class
