''' <summary>
''' Reads, adds, changes and deletes rows that pair an integer ID with an AD site name in the
''' LocationIdentity_ADSites set of an MDTEntities context. Each instance works through one context,
''' either supplied directly or built from a connection string. A constructor must have set that
''' context before any other method runs, because the other methods use it without checking. Add,
''' Edit and Delete save at once through SaveChanges. Edit and the integer overload of Delete first
''' find the row with the two-argument Get.
''' </summary>
Public Class Settings_ADSiteRepository
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

#Region "Constructors"

    Public Sub New(ByVal ConnectionString As String)

        ' A failure while building MDTEntities is logged and passed on to the caller.
        Try
            ' VB compares a Nothing string as equal to "", so either one leaves context unset.
            If (ConnectionString <> "") Then
                logger.Debug("Creating new Settings_ADSiteRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate Settings_ADSiteRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try

    End Sub

    Public Sub New(ByVal MDTContext As MDTEntities)

        ' Unlike the string constructor, this one logs an exception and does not rethrow it.
        Try
            If Not IsNothing(MDTContext) Then
                logger.Debug("Creating new Settings_ADSiteRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate Settings_ADSiteRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try

    End Sub

#End Region

#Region "Get"


    ''' <summary>
    ''' This returns the whole set as a query, which runs only when the caller enumerates it.
    ''' </summary>
    Public Function [Get]() As IQueryable(Of LocationIdentity_ADSite)

        Return context.LocationIdentity_ADSites

    End Function


    ''' <summary>
    ''' One ID can match several rows, one for each AD site.
    ''' </summary>
    Public Function [Get](ByVal IdentityID As Integer) As IQueryable(Of LocationIdentity_ADSite)

        Return From s In context.LocationIdentity_ADSites
               Where s.ID = IdentityID

    End Function


    Public Function [Get](ByVal IdentityID As Integer, ByVal ADSite As String) As LocationIdentity_ADSite

        ' FirstOrDefault returns Nothing when no row matches both the ID and the site.
        Return (From s In context.LocationIdentity_ADSites
               Where s.ID = IdentityID AndAlso s.ADSite = ADSite).FirstOrDefault()

    End Function

#End Region

#Region "Add"

    Public Function Add(ByVal LocationIdentity_ADSiteToAdd As LocationIdentity_ADSite) As LocationIdentity_ADSite

        ' For a Nothing argument the function ends without a Return, so the caller gets Nothing
        ' and nothing is saved.
        If Not IsNothing(LocationIdentity_ADSiteToAdd) Then
            context.AddToLocationIdentity_ADSites(LocationIdentity_ADSiteToAdd)
            context.SaveChanges()

            Return LocationIdentity_ADSiteToAdd
        End If

    End Function

    Public Function Add(ByVal IdentityID As Integer, ByVal ADSite As String) As LocationIdentity_ADSite
        ' An ID of zero or less returns Nothing. ADSite is not checked here.
        If IdentityID > 0 Then
            Dim LocationIdentity_ADSite As New LocationIdentity_ADSite
            LocationIdentity_ADSite.ID = IdentityID
            LocationIdentity_ADSite.ADSite = ADSite
            Return [Add](LocationIdentity_ADSite)
        End If
    End Function

#End Region


#Region "Edit"

    Public Function Edit(ByVal LocationID As Integer, ByVal OldADSite As String, ByVal ADSite As String) As LocationIdentity_ADSite
        Dim LocationIdentity_ADSite As LocationIdentity_ADSite = [Get](LocationID, OldADSite)

        ' Otherwise the found row is returned unchanged. For example, Edit(5, "A", "A") returns
        ' row (5, "A") without saving, and a missing row returns Nothing.
        If Not LocationIdentity_ADSite Is Nothing AndAlso ADSite <> "" AndAlso OldADSite <> ADSite Then
            Dim OldADSiteEntry As LocationIdentity_ADSite = [Get](LocationID, OldADSite)
            If Not IsNothing(OldADSiteEntry) Then
                ' Delete the old entry and recreate it with the new AD site
                context.DeleteObject(LocationIdentity_ADSite)

                LocationIdentity_ADSite = New LocationIdentity_ADSite
                LocationIdentity_ADSite.ID = LocationID
                LocationIdentity_ADSite.ADSite = ADSite
                context.AddToLocationIdentity_ADSites(LocationIdentity_ADSite)
                ' One SaveChanges call stores both the delete and the add.
                context.SaveChanges()
            End If

        End If

        Return LocationIdentity_ADSite

    End Function

#End Region

#Region "Delete"

    Public Function Delete(ByVal LocationIdentity_ADSiteToDelete As LocationIdentity_ADSite) As Boolean

        ' A Nothing argument falls through to the Boolean default, False.
        If Not IsNothing(LocationIdentity_ADSiteToDelete) Then
            Try
                ' Any exception from the delete or the save gives False.
                context.DeleteObject(LocationIdentity_ADSiteToDelete)
                context.SaveChanges()
            Catch ex As Exception
                logger.DebugException("Unhandled exception", ex)
                Return False
            End Try
            Return True
        End If

    End Function

    Public Function Delete(ByVal IdentityID As Integer, DefaultADSite As String) As Boolean
        ' An empty site, an ID of zero or less, or no matching row all end as False.
        If (DefaultADSite <> "") AndAlso (IdentityID > 0) Then
            Dim LocationIdentity_ADSite As LocationIdentity_ADSite = [Get](IdentityID, DefaultADSite)
            If Not IsNothing(LocationIdentity_ADSite) Then
                Return Delete(LocationIdentity_ADSite)
            End If
        End If
    End Function

#End Region

End Class
