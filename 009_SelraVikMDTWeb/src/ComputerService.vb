Imports MDTModel = SelraVik.MDT.Model
Imports Omu.ValueInjecter

Public Class ComputerService
    Private _ComputerRepository As MDTModel.ComputerRepository

    Public Sub New()
        Dim con As String

        con = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _ComputerRepository = New MDTModel.ComputerRepository(con)
    End Sub

    Public Sub New(ComputerRepository As MDTModel.ComputerRepository)
        _ComputerRepository = ComputerRepository
    End Sub

    Public Function GetComputer(ID As Integer) As ComputerDetailsModel
        Dim _Computer As MDTModel.ComputerIdentity
        Dim _ComputerModel As ComputerDetailsModel

        _Computer = _ComputerRepository.Get(ID)
        _ComputerModel = New ComputerDetailsModel
        _ComputerModel.InjectFrom(_Computer)

        Return _ComputerModel
    End Function

    ''' <summary>
    ''' FlatLoopValueInjection copies matching properties into a new entity. It then copies back
    ''' from the saved entity, so the caller sees values the repository set, such as the ID. A
    ''' Nothing argument is returned unchanged.
    ''' </summary>
    Public Function AddComputer(Computer As ComputerDetailsModel) As ComputerDetailsModel
        Dim _Computer As MDTModel.ComputerIdentity

        If Computer IsNot Nothing Then
            _Computer = New MDTModel.ComputerIdentity
            _Computer.InjectFrom(Of FlatLoopValueInjection)(Computer)
            _Computer = _ComputerRepository.Add(_Computer)
            Computer.InjectFrom(Of FlatLoopValueInjection)(_Computer)
        End If

        Return Computer
    End Function

    ''' <summary>
    ''' The stored entity is loaded first so properties the model lacks keep their values. If no row
    ''' has the ID, the model is returned unchanged.
    ''' </summary>
    Public Function UpdateComputer(Computer As ComputerDetailsModel) As ComputerDetailsModel
        Dim _Computer As MDTModel.ComputerIdentity

        If Computer IsNot Nothing Then
            _Computer = _ComputerRepository.Get(Computer.ID)
            If _Computer IsNot Nothing Then
                _Computer.InjectFrom(Of FlatLoopValueInjection)(Computer)
                _Computer = _ComputerRepository.Update(_Computer)
                Computer.InjectFrom(Of FlatLoopValueInjection)(_Computer)
            End If
        End If

        Return Computer
    End Function

    ''' <summary>
    ''' IDs of zero or below are never sent. True means only that the delete was issued; the
    ''' repository result is not read.
    ''' </summary>
    Public Function DeleteComputer(ID As Integer) As Boolean
        Dim Retval As Boolean = False
        If ID > 0 Then
            _ComputerRepository.Delete(ID)
            Retval = True
        End If
        Return Retval
    End Function

End Class
