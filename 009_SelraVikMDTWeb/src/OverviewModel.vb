''' <summary>
''' Model class for the overview of an identity.
''' </summary>
''' <remarks></remarks>
Public Class OverviewModel
    ''' <summary>
    ''' Any IIdentity model fits here, so one overview serves computers, locations, make/models and
    ''' roles.
    ''' </summary>
    Public Property Identity As IIdentity
    Public Property Controller As String
    Public Property AccessLevelSet As AccessLevelSet
End Class
