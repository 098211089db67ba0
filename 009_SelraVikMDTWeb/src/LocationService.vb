' Searches, reads, creates, updates and deletes location records in the MDT database, exposed as
' LocationDetailsModel. Add and update copy only the location name into the entity by hand. They
' then read the stored name, and on add the new ID, back into the caller's model.
Imports MDTModel = SelraVik.MDT.Model
Imports Omu.ValueInjecter

Public Class LocationService
    Private _LocationRepository As MDTModel.LocationRepository

    Public Sub New()
        Dim con As String

        con = Utilities.GetMDTDBConnectionString(Utilities.ConnectionStringType.EFConnection)
        _LocationRepository = New MDTModel.LocationRepository(con)
    End Sub

    Public Sub New(LocationRepository As MDTModel.LocationRepository)
        _LocationRepository = LocationRepository
    End Sub

    ''' <summary>
    ''' An empty search string returns every location; otherwise those whose name contains the text.
    ''' </summary>
    Public Function GetLocations(Optional SearchString As String = "") As IQueryable(Of LocationDetailsModel)
        Dim locations = _LocationRepository.Get()
        If Not String.IsNullOrEmpty(SearchString) Then
            ' Matching is a substring test on the name: a search for "Lab" keeps a location called
            ' "Lab 2".
            locations = locations.Where(Function(l) l.Location.Contains(SearchString))
        End If
        Return From l In locations
               Select New LocationDetailsModel With {.ID = l.ID, .Location = l.Location}
    End Function

    Public Function GetLocation(ID As Integer) As LocationDetailsModel
        Dim _Location As MDTModel.LocationIdentity
        Dim _LocationModel As LocationDetailsModel

        _Location = _LocationRepository.Get(ID)
        ' An unknown ID yields Nothing rather than an empty model.
        If _Location Is Nothing Then Return Nothing
        _LocationModel = New LocationDetailsModel
        _LocationModel.InjectFrom(_Location)

        Return _LocationModel
    End Function

    Public Function AddLocation(Location As LocationDetailsModel) As LocationDetailsModel
        Dim _Location As MDTModel.LocationIdentity

        If Location IsNot Nothing Then
            _Location = New MDTModel.LocationIdentity
            _Location.Location = Location.Location
            _Location = _LocationRepository.Add(_Location)
            ' The ID assigned by the repository is copied back so the caller can address the new
            ' record.
            Location.ID = _Location.ID
            Location.Location = _Location.Location
        End If

        Return Location
    End Function

    Public Function UpdateLocation(Location As LocationDetailsModel) As LocationDetailsModel
        Dim _Location As MDTModel.LocationIdentity

        If Location IsNot Nothing Then
            ' If no record has this ID, the model is returned unchanged and nothing is saved.
            _Location = _LocationRepository.Get(Location.ID)
            If _Location IsNot Nothing Then
                _Location.Location = Location.Location
                _Location = _LocationRepository.Update(_Location)
                Location.Location = _Location.Location
            End If
        End If

        Return Location
    End Function

    Public Function DeleteLocation(ID As Integer) As Boolean
        Dim Retval As Boolean = False
        ' Returns the repository's own result. IDs of 0 or below give False without any repository
        ' call.
        If ID > 0 Then
            Retval = _LocationRepository.Delete(ID)
        End If
        Return Retval
    End Function

End Class
