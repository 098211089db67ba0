Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' SCCM 2007 Package Program View
''' </summary>
''' <remarks></remarks>
Public Class v_Program

    ''' <summary>
    ''' ProgramName together with PackageID forms the key, so programs with the same name in
    ''' different packages are distinct entities.
    ''' </summary>
    <Key()>
    <Column(Order:=1)>
    Public Property ProgramName As String

    ''' <summary>
    ''' Foreign key to v_Package, required by the relationship set up in SCCM2007Entities.
    ''' </summary>
    <Key()>
    <Column(Order:=0)>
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
