' Models a certificate record keyed by SMSID, with approval and block state, issuer, key type,
' usage type and validity dates. The certificate body, public key and thumbprint carry the Lazy
' attribute.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Contains information about the certificates used by ConfigMgr.
''' </summary>
Public Class SMS_CertificateInfo
    Inherits SMS_BaseClass

    Public Enum enuKeyType
        SelfSign = 1
        Issued = 2
    End Enum

    Public Enum enuType
        ''' <summary>
        ''' The Description attribute holds the display text "Boot Media" for this member, whose
        ''' identifier cannot contain a space.
        ''' </summary>
        <Description("Boot Media")> BootMedia = 1
        PXE = 2
        ISVProxy = 3
    End Enum

    <Lazy()>
    Public Property Certificate As String
    Public Property IsApproved As Boolean
    Public Property IsBlocked As Boolean
    Public Property IssuedTo As String


    Public Property KeyType As enuKeyType


    <Lazy()>
    Public Property PublicKey As String


    <Key>
    Public Property SMSID As String


    <Lazy()>
    Public Property Thumbprint As String

    Public Property Type As enuType
    Public Property ValidFrom As Date
    Public Property ValidUntil As Date

End Class
