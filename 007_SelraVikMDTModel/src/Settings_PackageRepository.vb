' Wraps an Entity Framework object context to read, add, edit and delete package settings rows
' keyed by a one-character identity type, an identity ID and a per-identity sequence number.
' Either constructor sets the shared context, which every other method reads from and saves
' through. The key-based overloads find rows through the three-key Get or build a new row, then
' hand it to the entity-based overloads. Add assigns the sequence itself, so callers need not
' supply one.
Imports System.Data.Entity
Imports System.Linq
Imports System.Data.Objects

Public Class Settings_PackageRepository

    ''' <summary>
    ''' Set only in a constructor; when given an empty string or Nothing it stays unset.
    ''' </summary>
    Private ReadOnly context As MDTEntities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger

    Public Sub New(ByVal ConnectionString As String)
        ' Exceptions from creating the context are logged and then rethrown, whereas the other
        ' constructor only logs them.
        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new Settings_PackageRepository")
                context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate Settings_PackageRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    Public Sub New(ByVal MDTContext As MDTEntities)
        Try
            If MDTContext IsNot Nothing Then
                logger.Debug("Creating new Settings_AdministratorRepository")
                context = MDTContext
            Else
                logger.Warn("No conxtext supplied. Cannot instantiate Settings_AdministratorRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub

    Public Function [Get]() As IQueryable(Of Settings_Package)
        Return context.Settings_Packages
    End Function

    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer) As IQueryable(Of Settings_Package)
        ' The Char is turned into a one-character string because Type is compared as a string.
        ' Only a query is returned, so nothing runs against the database until it is enumerated.
        Return context.Settings_Packages.Where(Function(s) s.Type = CStr(IdentityType) And s.ID = IdentityID)
    End Function

    Public Function [Get](ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Settings_Package
        Return context.Settings_Packages.Where(Function(s) s.Type = CStr(IdentityType) And s.ID = IdentityID And s.Sequence = Sequence).FirstOrDefault()
    End Function

    Public Function Add(ByVal Settings_PackageToAdd As Settings_Package) As Settings_Package
        If Settings_PackageToAdd IsNot Nothing Then
            Dim s As Settings_Package
            Dim iNextSequence As Integer

            ' A row with the same type, ID and Packages text counts as a duplicate and is returned
            ' as it stands, without saving.
            s = context.Settings_Packages.Where(Function(p) p.Packages = Settings_PackageToAdd.Packages And p.ID = Settings_PackageToAdd.ID And p.Type = Settings_PackageToAdd.Type).FirstOrDefault()

            If s Is Nothing Then
                'Setting has to be added
                'Evaluate next possible configuration
                Dim MaxSettings = context.Settings_Packages.Where(Function(o) o.ID = Settings_PackageToAdd.ID And o.Type = Settings_PackageToAdd.Type).Count()
                ' The count comes first so that Max never runs over an empty set. With no rows,
                ' iNextSequence stays 0 and the first row gets sequence 1.
                If MaxSettings > 0 Then iNextSequence = context.Settings_Packages.Where(Function(o) o.ID = Settings_PackageToAdd.ID And o.Type = Settings_PackageToAdd.Type).Select(Function(o) o.Sequence).Max()

                ' Gaps are not reused: with sequences 1, 2 and 4, the new row gets 5.
                Settings_PackageToAdd.Sequence = iNextSequence + 1

                context.AddToSettings_Packages(Settings_PackageToAdd)

                context.SaveChanges()

                Return Settings_PackageToAdd
            Else
                Return s
            End If
        Else
            Return Nothing
        End If
    End Function

    Public Function Add(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Package As String) As Settings_Package
        ' No row is built for a non-positive IdentityID, and Nothing is returned instead. Sequence
        ' is left for the entity-based Add to fill.
        If IdentityType <> "" AndAlso IdentityID > 0 Then
            Dim Settings_Package As New Settings_Package()
            Settings_Package.Type = IdentityType
            Settings_Package.ID = IdentityID
            Settings_Package.Packages = Package

            Return Add(Settings_Package)
        Else
            Return Nothing
        End If
    End Function

    Public Function Edit(ByVal Settings_PackageToEdit As Settings_Package) As Settings_Package
        If Settings_PackageToEdit IsNot Nothing Then
            ' Copies the detached object's values onto the tracked entity with the same key in the
            ' Settings_Packages set. The caller's object, not the tracked one, is returned.
            context.ApplyCurrentValues(Of Settings_Package)("Settings_Packages", Settings_PackageToEdit)
            context.SaveChanges()

            Return Settings_PackageToEdit
        Else
            Return Nothing
        End If
    End Function

    Public Function Edit(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer, ByVal Package As String) As Settings_Package
        ' Only the Packages text changes. When no row matches, Nothing is returned and nothing is
        ' saved.
        Dim Settings_Package As Settings_Package = [Get](IdentityType, IdentityID, Sequence)
        If Settings_Package IsNot Nothing Then
            Settings_Package.Packages = Package
            context.SaveChanges()
        End If

        Return Settings_Package
    End Function

    Public Function Delete(ByVal Settings_PackageToDelete As Settings_Package) As Boolean
        If Settings_PackageToDelete IsNot Nothing Then
            Try
                ' Any failure while deleting or saving is logged and reported as False.
                context.DeleteObject(Settings_PackageToDelete)
                context.SaveChanges()
            Catch ex As Exception
                logger.DebugException("Unhandled exception", ex)
                Return False
            End Try

            Return True
        Else
            ' Nothing in a Boolean function yields False, so callers see a null argument the same
            ' way as a failed delete.
            Return Nothing
        End If
    End Function

    Public Function Delete(ByVal IdentityType As Char, ByVal IdentityID As Integer, ByVal Sequence As Integer) As Boolean
        ' A non-positive ID or sequence also yields False, since Nothing converts to False here.
        If IdentityType <> "" AndAlso IdentityID > 0 AndAlso Sequence > 0 Then
            Dim Setting As Settings_Package = [Get](IdentityType, IdentityID, Sequence)
            If Setting IsNot Nothing Then
                Return Delete(Setting)
            Else
                Return False
            End If
        Else
            Return Nothing
        End If
    End Function

End Class
