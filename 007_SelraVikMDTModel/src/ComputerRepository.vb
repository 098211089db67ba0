''' <summary>
''' Wraps an MDTentities context to read, add, update and delete ComputerIdentity rows, one computer
''' per call. Either constructor sets the context once, from a connection string or from a context
''' passed in, and every method uses it. When the string is empty or the passed context is Nothing,
''' the context stays Nothing. Add, Update and Delete each call SaveChanges at once, so each change
''' is written on its own. The lookups by ID return Nothing when no row matches.
''' </summary>
Public Class ComputerRepository
    Private ReadOnly context As MDTentities
    Private logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

    Public Sub New(ByVal ConnectionString As String)
        Try
            If ConnectionString <> "" Then
                logger.Debug("Creating new ComputerRepositry")

                Me.context = New MDTEntities(ConnectionString)
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate ComputerRepository.")
            End If
        Catch ex As Exception
            logger.DebugException("Unhandled exception", ex)
            Throw
        End Try
    End Sub

    Public Sub New(ByVal MDTContext As MDTentities)
        Try
            If Not MDTContext Is Nothing Then
                logger.Debug("Creating new ComputerRepositry")

                Me.context = MDTContext
            Else
                logger.Warn("No ConnectionString supplied. Cannot instantiate ComputerRepository.")
            End If
        Catch ex As Exception
            ' Unlike the string constructor, an exception here is logged but not rethrown.
            logger.DebugException("Unhandled exception", ex)
        End Try
    End Sub

    Public Function [Get]() As IQueryable(Of ComputerIdentity)
        logger.Debug("Get Computers")
        ' Returns the set unfiltered and not yet executed, so callers can add filters that run in
        ' the store.
        Return Me.context.ComputerIdentities
    End Function

    Public Function [Get](ComputerID As Integer) As ComputerIdentity
        logger.Debug("Get Computer Identity for ID {0}", ComputerID)
        Dim returnComputer = From c In Me.context.ComputerIdentities
            Where c.ID = ComputerID

        Return returnComputer.FirstOrDefault()
    End Function

    Public Function Add(ByVal Computer As ComputerIdentity) As ComputerIdentity
        logger.Debug("Adding new computer.")
        Me.context.AddToComputerIdentities(Computer)
        Me.context.SaveChanges()
        Return Computer
    End Function

    Public Function Update(ByVal Computer As ComputerIdentity) As ComputerIdentity
        Dim returnComputer As ComputerIdentity
        Try

            ' Loading the stored row attaches it to the context, which ApplyCurrentValues needs.
            ' It copies the scalar values of Computer onto the attached entity with the same key,
            ' and SaveChanges then writes the differences.
            Dim ComputerQuery = From c In Me.context.ComputerIdentities Where c.ID = Computer.ID
            Dim ExistingComputer As ComputerIdentity = ComputerQuery.FirstOrDefault()

            Me.context.ApplyCurrentValues(Of ComputerIdentity)("ComputerIdentities", Computer)

            Me.context.SaveChanges()

            returnComputer = Computer
        Catch ex As Exception
            Trace.WriteLine(ex.Message + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""))
            Throw
        End Try

        Return returnComputer
    End Function

    Public Function Delete(ByVal ComputerID As Integer) As Boolean
        Dim returnValue As Boolean = False
        Dim computerQuery = From c In Me.context.ComputerIdentities
            Where c.ID = ComputerID

        Dim existingComputer As ComputerIdentity = computerQuery.FirstOrDefault()

        ' An unknown ID deletes nothing and returns False.
        If Not existingComputer Is Nothing Then
            Me.context.DeleteObject(existingComputer)
            Me.context.SaveChanges()
            returnValue = True
        End If

        Return returnValue
    End Function
End Class
