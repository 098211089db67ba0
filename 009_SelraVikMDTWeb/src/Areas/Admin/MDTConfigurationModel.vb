' Collects the settings used to reach the MDT database: server, database name, credentials, an
' integrated-security switch and an enhanced-security switch. Server and database name are
' required, while username and password may be left blank.
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class MDTConfigurationModel

#Region "Properties"

        <LocalizedDisplayName("MDTDBServer", NameResourceType:=GetType(MyRes.MDTResources))>
        <Required()>
        Public Property MDTDBServer() As String

        <LocalizedDisplayName("MDTDBName", NameResourceType:=GetType(MyRes.MDTResources))>
        <Required()>
        Public Property MDTDBName() As String

        <LocalizedDisplayName("MDTDBUsername", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property MDTDBUsername() As String

        ''' <summary>
        ''' DataType.Password lets the editor templates render a masked input for this value.
        ''' </summary>
        <LocalizedDisplayName("MDTDBPassword", NameResourceType:=GetType(MyRes.MDTResources))>
        <DataType(DataType.Password)>
        Public Property MDTDBPassword() As String

        ''' <summary>
        ''' The label comes from the "IntegratedSecurityLong" resource key rather than one matching
        ''' the property name.
        ''' </summary>
        <LocalizedDisplayName("IntegratedSecurityLong", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property MDTDBIntegratedSecurity() As Boolean

        <LocalizedDisplayName("EnhancedSecurity", NameResourceType:=GetType(MyRes.MDTResources))>
        Public Property EnhancedSecurity() As Boolean


        ''' <summary>
        ''' MDTDatabases has no display attributes, so its label falls back to the property name in
        ''' any scaffolded output.
        ''' </summary>
        Public Property MDTDatabases() As List(Of String)

#End Region

    End Class
End Namespace
