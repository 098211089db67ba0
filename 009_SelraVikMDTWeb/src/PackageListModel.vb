''' <summary>
''' Model class to display an Applications.
''' </summary>
''' <remarks></remarks>
Public Class PackageListModel

    Public Property PackageID As String
    Public Property PackageName As String
    Public Property ProgramName As String
    Public Property Manufacturer As String
    Public Property Version As String
    Public Property Language As String

    Public ReadOnly Property PackageProgramName As String
        Get
            ' PackageID "P1" with ProgramName "Install" gives "P1:Install", which is the same pair
            ' that keys a v_Program.
            Return PackageID & ":" & ProgramName
        End Get
    End Property

End Class
