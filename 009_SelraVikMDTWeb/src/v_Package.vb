' Entity for packages read through SCCM2007Entities. PackageID is its key, and that context links
' it one-to-many to v_Program through v_Program.PackageID. The collection starts empty, so callers
' can add programs without a null check.
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' SCCM 2007 Package View
''' </summary>
''' <remarks></remarks>
Public Class v_Package
    #Region "Initialization"
    Sub New()

    End Sub
#End Region

    ''' <summary>
    ''' This string key is also the first part of v_Program's composite key.
    ''' </summary>
    <Key()>
    Public Property PackageID As String

    Public Property Name As String
    Public Property Version As String
    Public Property Language As String
    Public Property Manufacturer As String
    Public Property Description As String
    ''' <summary>
    ''' Nullable columns map to Nothing when the database holds NULL.
    ''' </summary>
    Public Property PkgSourceFlag As Nullable(Of Integer)
    Public Property SourceVersion As Nullable(Of Integer)
    Public Property Priority As Nullable(Of Integer)
    Public Property PkgFlags As Nullable(Of Integer)
    Public Property ActionInProgress As Nullable(Of Integer)
    Public Property ImageFlags As Nullable(Of Integer)
    Public Property PackageType As Nullable(Of Integer)

    ''' <summary>
    ''' Programs configured for this package.
    ''' </summary>
    Public Property v_Programs As ICollection(Of v_Program) = New HashSet(Of v_Program)

    End Class
