' Lists, reads, creates, updates and deletes computer records in the MDT database, exposed as
' ComputerDetailsModel. Reads come back as queries, so filtering and projection run only when the
' caller enumerates them. Single-record methods copy properties between model and entity with
' ValueInjecter and write the repository's result back into the model passed in.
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

    ''' <summary>
    ''' An empty search string returns every computer; otherwise a computer matches when its
    ''' description, asset tag, UUID, serial number or MAC address contains the text.
    ''' </summary>
    Public Function GetComputers(Optional SearchString As String = "") As IQueryable(Of ComputerDetailsModel)
        Dim computers = _ComputerRepository.Get()
        If Not String.IsNullOrEmpty(SearchString) Then
            ' The filter is appended to the query rather than run here, so nothing is fetched
            ' until the result is enumerated.
            computers = computers.Where(Function(c) c.Description.Contains(SearchString) Or c.AssetTag.Contains(SearchString) Or c.UUID.Contains(SearchString) Or c.SerialNumber.Contains(SearchString) Or c.MacAddress.Contains(SearchString))
        End If
        Return From c In computers
               Select New ComputerDetailsModel With {.ID = c.ID, .Description = c.Description, .AssetTag = c.AssetTag, .UUID = c.UUID, .SerialNumber = c.SerialNumber, .MacAddress = c.MacAddress}
    End Function

    Public Function GetComputer(ID As Integer) As ComputerDetailsModel
        Dim _Computer As MDTModel.ComputerIdentity
        Dim _ComputerModel As ComputerDetailsModel

        _Computer = _ComputerRepository.Get(ID)
        If _Computer Is Nothing Then Return Nothing
        _ComputerModel = New ComputerDetailsModel
        ' InjectFrom copies the properties whose names and types match from the entity into the
        ' new model.
        _ComputerModel.InjectFrom(_Computer)

        Return _ComputerModel
    End Function

    Public Function AddComputer(Computer As ComputerDetailsModel) As ComputerDetailsModel
        Dim _Computer As MDTModel.ComputerIdentity

        If Computer IsNot Nothing Then
            _Computer = New MDTModel.ComputerIdentity
            ' The model is flattened into a new entity and saved. The saved entity is then copied
            ' back so the caller's model picks up values such as the ID set by the repository. A
            ' Nothing argument is returned unchanged.
            _Computer.InjectFrom(Of FlatLoopValueInjection)(Computer)
            _Computer = _ComputerRepository.Add(_Computer)
            Computer.InjectFrom(Of FlatLoopValueInjection)(_Computer)
        End If

        Return Computer
    End Function

    Public Function UpdateComputer(Computer As ComputerDetailsModel) As ComputerDetailsModel
        Dim _Computer As MDTModel.ComputerIdentity

        If Computer IsNot Nothing Then
            ' An ID with no stored record leaves the model as sent and returns it without saving.
            _Computer = _ComputerRepository.Get(Computer.ID)
            If _Computer IsNot Nothing Then
                _Computer.InjectFrom(Of FlatLoopValueInjection)(Computer)
                _Computer = _ComputerRepository.Update(_Computer)
                Computer.InjectFrom(Of FlatLoopValueInjection)(_Computer)
            End If
        End If

        Return Computer
    End Function

    Public Function DeleteComputer(ID As Integer) As Boolean
        Dim Retval As Boolean = False
        ' IDs of 0 or below return False without touching the repository. Any other ID returns
        ' True once Delete completes without throwing.
        If ID > 0 Then
            _ComputerRepository.Delete(ID)
            Retval = True
        End If
        Return Retval
    End Function

End Class
