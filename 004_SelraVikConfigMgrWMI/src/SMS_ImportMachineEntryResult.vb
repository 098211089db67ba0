''' <summary>
''' Result class for SMS_SiteControlFile.ImportMachineEntry
''' </summary>
''' <remarks></remarks>
Public Class SMS_ImportMachineEntryResult
    Inherits SMS_BaseResult

#Region "Properties"
    ''' <summary>
    ''' Gets or sets MachineExists value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MachineExists() As Boolean

    ''' <summary>
    ''' Gets or sets ResourceID
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ResourceID() As Integer

    ''' <summary>
    ''' Gets or sets SMSUniqueIdentifier value
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SMSUniqueIdentifier() As String
#End Region
End Class
