''' <summary>
''' Manages LocationIdentity_DefaultGateway rows, each pairing an ID with a DefaultGateway string,
''' through one MDTEntities context that all methods share. Get narrows from every row, to one ID,
''' to the single row matching both ID and gateway. Edit and the keyed Delete use that last form to
''' find their rows. The ID-based Add builds an entity and hands it to the entity Add, which saves
''' it. The keyed Delete likewise hands the row it finds to the entity Delete. Edit replaces a
''' gateway by deleting the old row and adding a new one.
''' </summary>
Public Class Settings_GatewayRepository
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Public Sub New(ByVal ConnectionString As String)

        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new Settings_GatewayRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate Settings_GatewayRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the string constructor, exceptions here are logged and swallowed. A Nothing context
    ''' leaves context Nothing for later calls.
    ''' </summary>
    Public Sub New(ByVal MDTContext As MDTEntities)

        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new Settings_GatewayRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate Settings_GatewayRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try

    End Sub

    Public Function [Get]() As IQueryable(Of LocationIdentity_DefaultGateway)
        Return context.LocationIdentity_DefaultGateways
    End Function

    Public Function [Get](ByVal IdentityID As Int32) As IQueryable(Of LocationIdentity_DefaultGateway)
        ' This filters on the same ID column that the other overloads set from IdentityID or
        ' LocationID.
        Return context.LocationIdentity_DefaultGateways.Where(Function(s) s.ID = IdentityID)
    End Function

    Public Function [Get](ByVal IdentityID As Int32, ByVal DefaultGateway As String) As LocationIdentity_DefaultGateway
        Dim Setting As LocationIdentity_DefaultGateway

        Setting = context.LocationIdentity_DefaultGateways.Where(Function(s) s.ID = IdentityID And s.DefaultGateway = DefaultGateway).FirstOrDefault()
        Return Setting

    End Function

    Public Function Add(ByVal LocationIdentity_DefaultGatewayToAdd As LocationIdentity_DefaultGateway) As LocationIdentity_DefaultGateway

        ' For a Nothing argument the function ends without a Return, so the caller gets Nothing
        ' and nothing is saved.
        If LocationIdentity_DefaultGatewayToAdd IsNot Nothing Then
            context.AddToLocationIdentity_DefaultGateways(LocationIdentity_DefaultGatewayToAdd)

            context.SaveChanges()
            Return LocationIdentity_DefaultGatewayToAdd
        End If

    End Function

    Public Function Add(ByVal IdentityID As Int32, ByVal DefaultGateway As String) As LocationIdentity_DefaultGateway
        Dim NewSetting As LocationIdentity_DefaultGateway

        ' An IdentityID of zero or less yields Nothing without touching the context. The gateway
        ' string itself is not checked.
        If IdentityID > 0 Then

            NewSetting = New LocationIdentity_DefaultGateway
            NewSetting.ID = IdentityID
            NewSetting.DefaultGateway = DefaultGateway

            Return Add(NewSetting)

        End If

    End Function


    Public Function Edit(ByVal LocationID As Int32, ByVal OldDefaultGateway As String, ByVal DefaultGateway As String) As LocationIdentity_DefaultGateway
        Dim LocationIdentity_DefaultGatewayToEdit As LocationIdentity_DefaultGateway

        LocationIdentity_DefaultGatewayToEdit = [Get](LocationID, OldDefaultGateway)

        ' The change is skipped when the old row is missing, the new gateway is empty or
        ' unchanged, or the ID already has the new gateway. In those cases the found row, or
        ' Nothing, is returned as it is.
        If LocationIdentity_DefaultGatewayToEdit IsNot Nothing AndAlso DefaultGateway <> "" AndAlso OldDefaultGateway <> DefaultGateway Then

            Dim SettingToCheck As LocationIdentity_DefaultGateway = [Get](LocationID, DefaultGateway)
            If SettingToCheck Is Nothing Then

                ' The old row is deleted and saved before the replacement is added and saved. So
                ' if the second save throws, the ID is left with neither gateway.
                context.DeleteObject(LocationIdentity_DefaultGatewayToEdit)
                context.SaveChanges()
                LocationIdentity_DefaultGatewayToEdit = New LocationIdentity_DefaultGateway
                LocationIdentity_DefaultGatewayToEdit.ID = LocationID
                LocationIdentity_DefaultGatewayToEdit.DefaultGateway = DefaultGateway
                context.AddToLocationIdentity_DefaultGateways(LocationIdentity_DefaultGatewayToEdit)
                context.SaveChanges()

            End If

        End If
        Return LocationIdentity_DefaultGatewayToEdit
    End Function

    ''' <summary>
    ''' Returns True for a non-Nothing argument that was deleted and saved. Returns False when
    ''' the delete or save threw, or for Nothing.
    ''' </summary>
    Public Function Delete(ByVal LocationIdentity_DefaultGatewayToDelete As LocationIdentity_DefaultGateway) As Boolean
        If LocationIdentity_DefaultGatewayToDelete IsNot Nothing Then
            Try
                context.DeleteObject(LocationIdentity_DefaultGatewayToDelete)
                context.SaveChanges()
            Catch ex As Exception
                logger.DebugException("Unhandled exception", ex)
                Return False
            End Try
            Return True
        End If
    End Function

    Public Function Delete(ByVal IdentityID As Int32, ByVal DefaultGateway As String) As Boolean
        Dim LocationIdentity_DefaultGatewayToDelete As LocationIdentity_DefaultGateway

        Dim result As Boolean

        ' result starts False, so an empty gateway, a non-positive ID or no matching row all
        ' return False without deleting anything.
        If DefaultGateway <> "" AndAlso IdentityID > 0 Then
            LocationIdentity_DefaultGatewayToDelete = [Get](IdentityID, DefaultGateway)
            If LocationIdentity_DefaultGatewayToDelete IsNot Nothing Then
                result = Delete(LocationIdentity_DefaultGatewayToDelete)
            End If
        End If

        Return result
    End Function

End Class
