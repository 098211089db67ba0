' Searches, reads, creates, updates and deletes make and model pairs in the MDT database, exposed
' as MakeModelDetailsModel. Reads return deferred queries or a model filled by ValueInjecter. Add
' and update copy Make and Model by hand into the entity, save it, and copy the stored values back
' into the caller's model.
Imports MDTModel = SelraVik.MDT.Model
Imports Omu.ValueInjecter

Public Class MakeModelService
    Private _MakeModelRepository As MDTModel.MakeModelRepository

    Public Sub New()
        Dim con As String

        con = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _MakeModelRepository = New MDTModel.MakeModelRepository(con)
    End Sub

    Public Sub New(MakeModelRepository As MDTModel.MakeModelRepository)
        _MakeModelRepository = MakeModelRepository
    End Sub

    ''' <summary>
    ''' An empty search string returns every make/model; otherwise those whose make or model contains
    ''' the text.
    ''' </summary>
    Public Function GetMakeModels(Optional SearchString As String = "") As IQueryable(Of MakeModelDetailsModel)
        Dim makeModels = _MakeModelRepository.Get()
        If Not String.IsNullOrEmpty(SearchString) Then
            ' A record matches when either field contains the text, so "Pro" keeps a pair whose
            ' make or whose model includes it.
            makeModels = makeModels.Where(Function(m) m.Make.Contains(SearchString) Or m.Model.Contains(SearchString))
        End If
        Return From m In makeModels
               Select New MakeModelDetailsModel With {.ID = m.ID, .Make = m.Make, .Model = m.Model}
    End Function

    Public Function GetMakeModel(ID As Integer) As MakeModelDetailsModel
        Dim _MakeModel As MDTModel.MakeModelIdentity
        Dim _MakeModelModel As MakeModelDetailsModel

        _MakeModel = _MakeModelRepository.Get(ID)
        ' An unknown ID yields Nothing rather than an empty model.
        If _MakeModel Is Nothing Then
            Return Nothing
        End If
        _MakeModelModel = New MakeModelDetailsModel
        _MakeModelModel.InjectFrom(_MakeModel)

        Return _MakeModelModel
    End Function

    Public Function AddMakeModel(MakeModel As MakeModelDetailsModel) As MakeModelDetailsModel
        Dim _MakeModel As MDTModel.MakeModelIdentity

        If MakeModel IsNot Nothing Then
            _MakeModel = New MDTModel.MakeModelIdentity
            _MakeModel.Make = MakeModel.Make
            _MakeModel.Model = MakeModel.Model
            _MakeModel = _MakeModelRepository.Add(_MakeModel)
            ' The repository's ID and stored values overwrite the caller's, so the returned model
            ' matches what was saved.
            MakeModel.ID = _MakeModel.ID
            MakeModel.Model = _MakeModel.Model
            MakeModel.Make = _MakeModel.Make
        End If

        Return MakeModel
    End Function

    Public Function UpdateMakeModel(MakeModel As MakeModelDetailsModel) As MakeModelDetailsModel
        Dim _MakeModel As MDTModel.MakeModelIdentity

        If MakeModel IsNot Nothing Then
            ' Only an existing record is changed; an unknown ID returns the model as sent, with
            ' nothing written.
            _MakeModel = _MakeModelRepository.Get(MakeModel.ID)
            If _MakeModel IsNot Nothing Then
                _MakeModel.Model = MakeModel.Model
                _MakeModel.Make = MakeModel.Make
                _MakeModel = _MakeModelRepository.Update(_MakeModel)
                MakeModel.Model = _MakeModel.Model
                MakeModel.Make = _MakeModel.Make

            End If
        End If

        Return MakeModel
    End Function

    Public Function DeleteMakeModel(ID As Integer) As Boolean
        Dim Retval As Boolean = False
        ' IDs of 0 or below give False without a call; otherwise the result is whatever the
        ' repository's Delete reports.
        If ID > 0 Then
            Retval = _MakeModelRepository.Delete(ID)
        End If
        Return Retval
    End Function

End Class
