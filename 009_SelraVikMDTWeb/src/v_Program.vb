Imports System.ComponentModel.DataAnnotations

''' <summary>
''' SCCM 2007 Package Program View
''' </summary>
''' <remarks></remarks>
Public Class v_Program

    ''' <summary>
    ''' ProgramName alone is the key, so the context treats rows with the same program name as one
    ''' entity, whatever their PackageID.
    ''' </summary>
    <Key()>
    Public Property ProgramName As String

    ''' <summary>
    ''' Foreign key to v_Package, required by the relationship set up in SCCM2007Entities.
    ''' </summary>
    Public Property PackageID As String
    Public Property CommandLine As String
    Public Property Comment As String
    Public Property Description As String
    Public Property Requirements As String
    Public Property ProgramFlags As Nullable(Of Integer)
    Public Property ActionInProgress As Nullable(Of Integer)

    ''' <summary>
    ''' Package for this program
    ''' </summary>
    Public Property v_Package As v_Package

End Class
