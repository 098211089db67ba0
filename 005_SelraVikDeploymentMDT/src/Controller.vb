Imports System.Data.SqlClient

''' <summary>
''' The class holds no state besides the connection, so the public methods can be called in any
''' order. Nesting one call inside another only works through methods that first test the connection
''' state.
''' </summary>
Public Class Controller
    ''' <summary>
    ''' Every method shares this connection. Each call opens it and closes it again in Finally, so
    ''' it is normally closed between calls. It stays Nothing when the constructor receives an empty
    ''' connection string.
    ''' </summary>
    Private _Connection As SqlConnection

    ''' <summary>
    ''' Only creates the connection object; nothing is opened here, so a wrong or unreachable server
    ''' first shows up on the first data call. VB treats Nothing as equal to "", so a Nothing string
    ''' also leaves _Connection unset, and an instance built that way cannot be used for database
    ''' work.
    ''' </summary>
    Sub New(ByVal ConnectionString As String)
        If ConnectionString <> "" Then
            Trace.WriteLine("MDT Controller - New: Creating Connection")
            _Connection = New SqlConnection(ConnectionString)
        End If
    End Sub

    ''' <summary>
    ''' Inserts a computer through the AddComputer procedure and returns the ID from the procedure's
    ''' scalar result. It returns 0 when no identifier was given, when the scalar is DBNull, or when
    ''' an error was caught and logged.
    ''' </summary>
    Public Overloads Function AddComputer(SerialNumber As String, AssetTag As String, MacAddress As String, UUID As String, Description As String) As Integer
        Dim NewID As Integer = 0

        ' At least one of the four identifiers must be non-empty; Description alone is not enough.
        ' A Nothing argument counts as empty because VB string comparison treats Nothing as "".
        ' And evaluates all four comparisons, which is harmless because none of them has side
        ' effects.
        If (SerialNumber = "" And AssetTag = "" And MacAddress = "" And UUID = "") Then
            Return 0
        End If

        Try
            _Connection.Open()

            Dim C As New SqlCommand("AddComputer", _Connection)
            C.CommandType = CommandType.StoredProcedure
            ' The sizes (255 for serial number, asset tag and description, 50 for MAC address and
            ' UUID) cap what is sent for each parameter. Changing them here without changing the
            ' procedure's declared parameters can make the two disagree.
            C.Parameters.Add("@SerialNumber", SqlDbType.NVarChar, 255).Value = SerialNumber
            C.Parameters.Add("@AssetTag", SqlDbType.NVarChar, 255).Value = AssetTag
            C.Parameters.Add("@MacAddress", SqlDbType.NVarChar, 50).Value = MacAddress
            C.Parameters.Add("@UUID", SqlDbType.NVarChar, 50).Value = UUID
            C.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = Description

            ' ExecuteScalar yields the first column of the first row. When the procedure returns
            ' no row, R is Nothing, which IsDBNull does not flag; Convert.ToInt32(Nothing) then
            ' gives 0, so NewID is still 0 in that case.
            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                NewID = Convert.ToInt32(R)
                Trace.WriteLine("AddComputer: Added Computer with ID" & NewID)
            End If

        Catch ex As Exception
            Trace.WriteLine("AddComputer: Unhandled Error occured. " & ex.ToString)
        Finally
            ' Close runs on every path, including after an exception and after the early Return in
            ' other methods' Try blocks, so the shared connection is ready for the next call.
            _Connection.Close()
        End Try

        Return NewID
    End Function

    ''' <summary>
    ''' Delegates to the field-based overload and passes the object's identifiers and description.
    ''' The object's ID is not used, and a Nothing object returns 0 without touching the database.
    ''' </summary>
    Public Overloads Function AddComputer(NewComputer As ComputerIdentity) As Integer
        Dim result As Integer = 0

        If NewComputer IsNot Nothing Then
            result = AddComputer(NewComputer.SerialNumber, NewComputer.AssetTag, NewComputer.MacAddress, NewComputer.UUID, NewComputer.Description)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Deletes a computer matched by its identifiers through the DeleteComputer procedure and
    ''' returns the procedure's scalar as text. All-empty identifiers return an empty string without
    ''' a database call. Which of the four values the match uses is decided inside the procedure.
    ''' </summary>
    Public Overloads Function DeleteComputer(SerialNumber As String, AssetTag As String, MacAddress As String, UUID As String) As String
        Dim result As String = ""

        If (SerialNumber = "" And AssetTag = "" And MacAddress = "" And UUID = "") Then
            Return result
        End If

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteComputer", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@SerialNumber", SqlDbType.NVarChar, 255).Value = SerialNumber
            C.Parameters.Add("@AssetTag", SqlDbType.NVarChar, 255).Value = AssetTag
            C.Parameters.Add("@MacAddress", SqlDbType.NVarChar, 50).Value = MacAddress
            C.Parameters.Add("@UUID", SqlDbType.NVarChar, 50).Value = UUID

            ' If the procedure returns no row, R is Nothing and R.ToString throws. The catch logs
            ' that exception and result stays empty, which is the same outcome as a DBNull scalar.
            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteComputer: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes by primary key through DeleteComputerByID. IDs of 0 or below skip the database and
    ''' return an empty string.
    ''' </summary>
    Public Overloads Function DeleteComputer(ComputerID As Integer) As String
        Dim result As String = ""

        If ComputerID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("DeleteComputerByID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@ComputerID", SqlDbType.Int).Value = ComputerID

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteComputerByID: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Chooses the delete path from the object. A positive ID uses the ID overload; otherwise the
    ''' four identifier values stored in the object are sent. For example, ID 0 with serial "ABC"
    ''' and empty other fields goes to the identifier procedure with only the serial set. A Nothing
    ''' object returns 0.
    ''' </summary>
    Public Overloads Function DeleteComputer(Computer As ComputerIdentity) As Integer
        Dim result As Integer = 0

        If Computer IsNot Nothing Then
            If Computer.ID > 0 Then
                result = DeleteComputer(Computer.ID)
            Else
                result = DeleteComputer(Computer.SerialNumber, Computer.AssetTag, Computer.MacAddress, Computer.UUID)
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads one computer by ID. The result is never Nothing: the ID is 0 or below, the procedure
    ''' returns no row, or an error is logged, it is a new ComputerIdentity with no fields read from
    ''' the database.
    ''' </summary>
    Public Function GetComputer(ComputerID As Integer) As ComputerIdentity
        Dim result As New ComputerIdentity

        If ComputerID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("GetComputer", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@ComputerID", SqlDbType.Int).Value = ComputerID

                Dim reader = C.ExecuteReader
                Dim Computer As New ComputerIdentity

                ' HasRows is checked before Read, so an empty result leaves the new object
                ' untouched. If the procedure returns several rows, only the first is used. The
                ' reader is left open until the connection is closed in Finally.
                If reader.HasRows Then
                    reader.Read()
                    ' The text columns go through ToString, so a DBNull value becomes an empty
                    ' string. The ID column has to be non-null, because Convert.ToInt32 does not
                    ' accept DBNull; a null ID raises an exception that the catch logs.
                    Computer.ID = Convert.ToInt32(reader.Item("ID"))
                    Computer.SerialNumber = reader.Item("SerialNumber").ToString
                    Computer.AssetTag = reader.Item("AssetTag").ToString
                    Computer.MacAddress = reader.Item("MacAddress").ToString
                    Computer.UUID = reader.Item("UUID").ToString
                    Computer.Description = reader.Item("Description").ToString
                End If

                ' result is replaced only after the row has been copied completely. A failure
                ' while reading the row therefore returns the untouched object created at the top.
                result = Computer

            Catch ex As Exception
                Trace.WriteLine("GetComputer: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads every computer into a list, one ComputerIdentity per row, in the order the procedure
    ''' returns them. The list is returned from inside the Try. When an exception is caught, the
    ''' function ends without a Return and gives its default, Nothing, so callers need to handle
    ''' Nothing as well as an empty list.
    ''' </summary>
    Public Function GetComputers() As List(Of ComputerIdentity)
        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetComputers", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim reader = C.ExecuteReader
            Dim Computers As New List(Of ComputerIdentity)

            While reader.Read
                Dim Computer As New ComputerIdentity

                ' Each row is mapped the same way as in GetComputer: a text column holding DBNull
                ' becomes "", while the ID column must be non-null.
                Computer.ID = Convert.ToInt32(reader.Item("ID"))
                Computer.SerialNumber = reader.Item("SerialNumber").ToString
                Computer.AssetTag = reader.Item("AssetTag").ToString
                Computer.MacAddress = reader.Item("MacAddress").ToString
                Computer.UUID = reader.Item("UUID").ToString
                Computer.Description = reader.Item("Description").ToString

                Computers.Add(Computer)
            End While

            ' Returning from inside Try still runs Finally, so the connection is closed before the
            ' caller receives the list.
            Return Computers

        Catch ex As Exception
            Trace.WriteLine("GetComputers: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up a computer's ID from any of its identifiers. result is an uninitialised Integer, so
    ''' it returns 0 when all identifiers are empty, when nothing matches, or when an error is
    ''' logged.
    ''' </summary>
    Public Function GetComputerID(SerialNumber As String, AssetTag As String, MacAddress As String, UUID As String) As Integer
        Dim result As Integer

        If (SerialNumber = "" And AssetTag = "" And MacAddress = "" And UUID = "") Then
            Return result
        End If

        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetComputerID", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@SerialNumber", SqlDbType.NVarChar, 255).Value = SerialNumber
            C.Parameters.Add("@AssetTag", SqlDbType.NVarChar, 255).Value = AssetTag
            C.Parameters.Add("@MacAddress", SqlDbType.NVarChar, 50).Value = MacAddress
            C.Parameters.Add("@UUID", SqlDbType.NVarChar, 50).Value = UUID

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = Convert.ToInt32(R)
            End If

        Catch ex As Exception
            Trace.WriteLine("GetComputerID: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Single-value variant of the ID lookup. One search string goes to SearchComputerID, and the
    ''' procedure decides which columns it is compared with. An empty string returns 0 without a
    ''' database call. The parameter holds at most 50 characters, fewer than the 255 used for serial
    ''' number and asset tag.
    ''' </summary>
    Public Function SearchComputerID(SearchValue As String) As Integer
        Dim result As Integer

        If SearchValue <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("SearchComputerID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@SearchValue", SqlDbType.NVarChar, 50).Value = SearchValue

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("SearchComputerID: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Updates a computer found by its identifiers, sending Description as the new value, and
    ''' returns the procedure's scalar as an Integer. A VB function that ends without Return gives
    ''' its type's default. Every path that misses the inner Return therefore yields 0, including a
    ''' DBNull scalar and a logged error.
    ''' </summary>
    Public Overloads Function UpdateComputer(SerialNumber As String, AssetTag As String, MacAddress As String, UUID As String, Description As String) As Integer

        If (SerialNumber = "" And AssetTag = "" And MacAddress = "" And UUID = "") Then
            Return 0
        End If

        Try
            _Connection.Open()

            Dim C As New SqlCommand("UpdateComputer", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@SerialNumber", SqlDbType.NVarChar, 255).Value = SerialNumber
            C.Parameters.Add("@AssetTag", SqlDbType.NVarChar, 255).Value = AssetTag
            C.Parameters.Add("@MacAddress", SqlDbType.NVarChar, 50).Value = MacAddress
            C.Parameters.Add("@UUID", SqlDbType.NVarChar, 50).Value = UUID
            C.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = Description

            Dim R = C.ExecuteScalar()

            ' The Return inside Try still passes through Finally, so the connection closes before
            ' the value reaches the caller.
            If IsDBNull(R) = False Then
                Return Convert.ToInt32(R)
            End If

        Catch ex As Exception
            Trace.WriteLine("UpdateComputer: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Forwards the object's identifiers and description to the field-based update. The object's ID
    ''' is not used; UpdateComputerByID is the method that locates a row by ID. A Nothing object
    ''' returns 0.
    ''' </summary>
    Public Overloads Function UpdateComputer(Computer As ComputerIdentity) As Integer
        Dim result As Integer = 0

        If Computer IsNot Nothing Then
            result = UpdateComputer(Computer.SerialNumber, Computer.AssetTag, Computer.MacAddress, Computer.UUID, Computer.Description)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sends the ID together with all five field values to UpdateComputerByID, so the identifiers
    ''' themselves can be changed here. IDs of 0 or below, a DBNull scalar and a logged error all
    ''' end without Return and yield 0.
    ''' </summary>
    Public Function UpdateComputerByID(ComputerID As Integer, SerialNumber As String, AssetTag As String, MacAddress As String, UUID As String, Description As String) As Integer

        If ComputerID > 0 Then
            Try
                _Connection.Open()


                Dim C As New SqlCommand("UpdateComputerByID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@ComputerID", SqlDbType.Int).Value = ComputerID
                C.Parameters.Add("@SerialNumber", SqlDbType.NVarChar, 255).Value = SerialNumber
                C.Parameters.Add("@AssetTag", SqlDbType.NVarChar, 255).Value = AssetTag
                C.Parameters.Add("@MacAddress", SqlDbType.NVarChar, 50).Value = MacAddress
                C.Parameters.Add("@UUID", SqlDbType.NVarChar, 50).Value = UUID
                C.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = Description

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    Return Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("UpdateComputerByID: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the role names assigned to a computer, taken from ComputerRoles rows where any
    ''' supplied identifier equals its column. Unlike the other reads, this one builds its SQL text
    ''' here instead of calling a procedure. Every value is still bound as a parameter, so only
    ''' fixed column fragments enter the text. All-empty identifiers return an empty list.
    ''' </summary>
    Public Function GetComputerRoles(SerialNumber As String, AssetTag As String, MacAddress As String, UUID As String) As List(Of String)
        Dim Results As New List(Of String)

        If (SerialNumber = "" And AssetTag = "" And MacAddress = "" And UUID = "") Then
            Return Results
        End If

        Try
            _Connection.Open()

            ' CreateCommand ties the command to the shared connection. CommandType keeps its
            ' default, Text, which is what a literal SELECT needs.
            Dim C = _Connection.CreateCommand
            Dim sSQL As String
            ' firstFilter records whether a condition has been written yet, so " OR" only goes
            ' between conditions. Example: MacAddress and AssetTag empty, SerialNumber "S1" and
            ' UUID "U1" give "SELECT Role FROM ComputerRoles WHERE ( SerialNumber = @SerialNumber
            ' OR UUID = @UUID)". The guard above ensures at least one condition, so the
            ' parentheses are never empty.
            Dim firstFilter = True


            sSQL = "SELECT Role FROM ComputerRoles WHERE ("

            ' Only non-empty identifiers become conditions and parameters, so a parameter is never
            ' added without a matching placeholder in the text.
            If MacAddress <> "" Then
                sSQL = sSQL & "MacAddress = @MacAddress"
                C.Parameters.Add("@MacAddress", SqlDbType.NVarChar, 50).Value = MacAddress
                firstFilter = False
            End If

            If SerialNumber <> "" Then
                If firstFilter = False Then sSQL = sSQL & " OR"
                sSQL = sSQL & " SerialNumber = @SerialNumber"
                C.Parameters.Add("@SerialNumber", SqlDbType.NVarChar, 255).Value = SerialNumber
                firstFilter = False
            End If

            If AssetTag <> "" Then
                If firstFilter = False Then sSQL = sSQL & " OR"
                sSQL = sSQL & " AssetTag = @AssetTag"
                C.Parameters.Add("@AssetTag", SqlDbType.NVarChar, 255).Value = AssetTag
                firstFilter = False
            End If

            ' UUID is the last condition, so firstFilter no longer needs updating after it.
            If UUID <> "" Then
                If firstFilter = False Then sSQL = sSQL & " OR"
                sSQL = sSQL & " UUID = @UUID"
                C.Parameters.Add("@UUID", SqlDbType.NVarChar, 50).Value = UUID
            End If

            sSQL = sSQL & ")"

            C.CommandText = sSQL
            Trace.WriteLine("Executing sql string: " & C.CommandText, "GetComputerRoles")

            Dim reader = C.ExecuteReader

            ' Results is filled row by row. If a later row throws, the catch logs the error and
            ' the roles already collected are still returned, so a partial list is possible.
            While reader.Read
                Results.Add(reader.Item("Role").ToString)
                Trace.WriteLine("Added Role " & reader.Item("Role").ToString & " to Resultset", "GetComputerRoles")
            End While

            reader.Close()

        Catch ex As Exception
            Trace.WriteLine("GetComputerRoles: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return Results
    End Function

    ''' <summary>
    ''' Runs the parameterless SynchronizeComputers procedure and returns its scalar as text, or an
    ''' empty string on DBNull or error. What gets synchronised is decided entirely by the
    ''' procedure.
    ''' </summary>
    Public Function SynchronizeComputers() As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("SynchronizeComputers", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("SynchronizeComputers: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Inserts a location name and returns its ID. It returns 0 for an empty name, a DBNull scalar
    ''' or a logged error, because result is an uninitialised Integer.
    ''' </summary>
    Public Overloads Function AddLocation(Location As String) As Integer
        Dim result As Integer

        If Location <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddLocation", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Location", SqlDbType.NVarChar, 50).Value = Location

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("AddLocation: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Forwards only the Location name. The object's ID and default gateways are not sent, and a
    ''' Nothing object returns 0.
    ''' </summary>
    Public Overloads Function AddLocation(NewLocation As LocationIdentity) As Integer
        Dim Result As Integer

        If NewLocation IsNot Nothing Then
            Result = AddLocation(NewLocation.Location)
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Deletes a location by name and returns the scalar as an Integer. There is no empty-name
    ''' guard, so an empty string is passed to the procedure unchanged.
    ''' </summary>
    Public Overloads Function DeleteLocation(Location As String) As Integer
        Dim result As Integer = 0

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteLocation", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@Location", SqlDbType.NVarChar, 50).Value = Location

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = Convert.ToInt32(R)
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteLocation: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes a location by ID and returns the scalar as text. Unlike the computer and make/model
    ''' ID deletes, IDs of 0 or below are still sent to the procedure.
    ''' </summary>
    Public Overloads Function DeleteLocationByID(LocationID As Integer) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteLocationByID", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@LocationID", SqlDbType.Int).Value = LocationID

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteLocationByID: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads one location and then its default gateways. The result is never Nothing: the ID is 0
    ''' or below, the row is missing, or an error is logged, it is a new LocationIdentity with
    ''' nothing read into it.
    ''' </summary>
    Public Overloads Function GetLocation(LocationID As Integer) As LocationIdentity
        Dim result As New LocationIdentity

        If LocationID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("GetLocation", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@LocationID", SqlDbType.Int).Value = LocationID

                Dim reader = C.ExecuteReader
                Dim Location As New LocationIdentity

                ' Read both moves to the first row and reports whether one exists, so no separate
                ' HasRows check is needed. The gateway list is only loaded when a row was found.
                If reader.Read Then
                    Location.ID = Convert.ToInt32(reader.Item("ID"))
                    Location.Location = reader.Item("Location").ToString

                    ' The reader must be closed before the gateway query runs on the same
                    ' connection. A SqlConnection without multiple active result sets rejects a
                    ' second command while a reader is still open.
                    reader.Close()

                    ' GetDefaultGatewaysForLocation reuses the connection because it opens only
                    ' when the connection is closed. It closes the connection in its own Finally.
                    ' The Close in this method's Finally then runs on an already closed
                    ' connection, which SqlConnection allows.
                    Location.DefaultGateways = GetDefaultGatewaysForLocation(Location.ID)
                End If

                result = Location

            Catch ex As Exception
                Trace.WriteLine("GetLocation: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Maps a location name to its ID. An empty name, no match, DBNull or a logged error all give
    ''' 0.
    ''' </summary>
    Public Overloads Function GetLocationID(Location As String) As Integer
        Dim result As Integer

        If Location <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("GetLocationID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Location", SqlDbType.NVarChar, 50).Value = Location

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("GetLocationID: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Lists all locations together with their gateways in two phases: first every row is copied
    ''' into memory, then the gateways are fetched for each location. result is replaced only after
    ''' both phases finish. The gateway method catches its own errors, so a failure in the first
    ''' phase returns an empty list, never a half-read one.
    ''' </summary>
    Public Overloads Function GetLocations() As List(Of LocationIdentity)
        Dim result As New List(Of LocationIdentity)
        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetLocations", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim reader = C.ExecuteReader
            Dim Locations As New List(Of LocationIdentity)

            While reader.Read
                Dim Location As New LocationIdentity

                Location.ID = Convert.ToInt32(reader.Item("ID"))
                Location.Location = reader.Item("Location").ToString

                Locations.Add(Location)
            End While

            ' The reader has to be closed before the loop, because each gateway lookup runs a new
            ' command on the same connection.
            reader.Close()

            ' Each gateway call closes the connection in its Finally, and the next call reopens
            ' it. For 3 locations that makes one list query and three gateway queries: the first
            ' reuses the open connection and the other two reopen it.
            For Each Location In Locations
                Location.DefaultGateways = GetDefaultGatewaysForLocation(Location.ID)
            Next

            result = Locations

        Catch ex As Exception
            Trace.WriteLine("GetRoles: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Renames a location. It needs a positive ID and a non-empty name; otherwise it returns 0
    ''' without a database call. A DBNull scalar or a logged error also leaves 0.
    ''' </summary>
    Public Overloads Function UpdateLocation(LocationID As Integer, Location As String) As Integer
        Dim result As Integer

        If LocationID > 0 AndAlso Location <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("UpdateLocation", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@LocationID", SqlDbType.Int).Value = LocationID
                C.Parameters.Add("@Location", SqlDbType.NVarChar, 50).Value = Location

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("UpdateLocation: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sends only the ID and name; gateways are not updated here. A Nothing object ends without
    ''' Return and yields 0.
    ''' </summary>
    Public Overloads Function UpdateLocation(Location As LocationIdentity) As Integer
        If Location IsNot Nothing Then
            Return UpdateLocation(Location.ID, Location.Location)
        End If
    End Function

    ''' <summary>
    ''' Runs the parameterless SynchronizeLocations procedure and returns its scalar as text, or an
    ''' empty string on DBNull or error.
    ''' </summary>
    Public Function SynchronizeLocations() As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("SynchronizeLocations", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("SynchronizeLocations: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Inserts a make/model pair and returns its ID. Both parts must be non-empty. Every path that
    ''' misses the inner Return, including a DBNull scalar and a logged error, ends the function and
    ''' yields 0.
    ''' </summary>
    Public Overloads Function AddMakeModel(Make As String, Model As String) As Integer
        If Make <> "" AndAlso Model <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddMakeModel", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Make", SqlDbType.NVarChar, 255).Value = Make
                C.Parameters.Add("@Model", SqlDbType.NVarChar, 255).Value = Model

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    Return Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("AddMakeModel: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Forwards Make and Model only; the object's ID is not sent. A Nothing object yields 0.
    ''' </summary>
    Public Overloads Function AddMakeModel(NewMakeModel As MakeModelIdentity) As Integer
        If NewMakeModel IsNot Nothing Then
            Return AddMakeModel(NewMakeModel.Make, NewMakeModel.Model)
        End If
    End Function

    ''' <summary>
    ''' Deletes the pair matching both Make and Model and returns the scalar as an Integer. It
    ''' yields 0 when either part is empty, when the scalar is DBNull, or when an error is logged.
    ''' </summary>
    Public Overloads Function DeleteMakeModel(Make As String, Model As String) As Integer
        If Make <> "" AndAlso Model <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("DeleteMakeModel", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Make", SqlDbType.NVarChar, 255).Value = Make
                C.Parameters.Add("@Model", SqlDbType.NVarChar, 255).Value = Model

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    Return Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteMakeModel: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Deletes a pair by ID and returns the scalar as text. IDs of 0 or below return an empty
    ''' string without a database call.
    ''' </summary>
    Public Overloads Function DeleteMakeModelByID(MakeModelID As Integer) As String
        Dim result As String = ""

        If MakeModelID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("DeleteMakeModelByID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MakeModelID", SqlDbType.Int).Value = MakeModelID

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteMakeModelByID: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads one make/model pair by ID. The result is never Nothing: for IDs of 0 or below, a
    ''' missing row or a logged error, it is a new MakeModelIdentity with nothing read into it. Only
    ''' the first row is used.
    ''' </summary>
    Public Overloads Function GetMakeModel(MakeModelID As Integer) As MakeModelIdentity
        Dim result As New MakeModelIdentity

        If MakeModelID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("GetMakeModel", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MakeModelID", SqlDbType.Int).Value = MakeModelID

                Dim reader = C.ExecuteReader
                Dim makeModel As New MakeModelIdentity

                If reader.HasRows Then
                    reader.Read()
                    makeModel.ID = Convert.ToInt32(reader.Item("ID"))
                    makeModel.Make = reader.Item("Make").ToString
                    makeModel.Model = reader.Item("Model").ToString
                End If

                result = makeModel

            Catch ex As Exception
                Trace.WriteLine("GetMakeModel: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads every make/model pair. The list is assigned to result only after the loop ends, so an
    ''' error partway through returns an empty list, not the rows read so far.
    ''' </summary>
    Public Function GetMakeModels() As List(Of MakeModelIdentity)
        Dim result As New List(Of MakeModelIdentity)
        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetMakeModels", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim reader = C.ExecuteReader
            Dim makeModels As New List(Of MakeModelIdentity)

            While reader.Read
                Dim MakeModel As New MakeModelIdentity

                MakeModel.ID = Convert.ToInt32(reader.Item("ID"))
                ' Make and Model are assigned from the raw column objects, without ToString, and
                ' are converted to the property types on assignment.
                MakeModel.Make = reader.Item("Make")
                MakeModel.Model = reader.Item("Model")

                makeModels.Add(MakeModel)
            End While

            result = makeModels

        Catch ex As Exception
            Trace.WriteLine("GetMakeModels: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Maps a make and a model to the pair's ID. Both must be non-empty. Otherwise, and when the
    ''' scalar is DBNull or an error is logged, the function ends without Return and yields 0.
    ''' </summary>
    Public Overloads Function GetMakeModelID(Make As String, Model As String) As Integer
        If Make <> "" AndAlso Model <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("GetMakeModelID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Make", SqlDbType.NVarChar, 255).Value = Make
                C.Parameters.Add("@Model", SqlDbType.NVarChar, 255).Value = Model

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    Return Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("GetMakeModelID: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Looks the pair up by its names; the object's ID is not used. A Nothing object yields 0.
    ''' </summary>
    Public Overloads Function GetMakeModelID(makeModel As MakeModelIdentity) As Integer
        If makeModel IsNot Nothing Then
            Return GetMakeModelID(makeModel.Make, makeModel.Model)
        End If
    End Function

    ''' <summary>
    ''' Renames the pair with the given ID. It needs a positive ID and two non-empty names;
    ''' otherwise it yields 0, as it also does for a DBNull scalar or a logged error.
    ''' </summary>
    Public Overloads Function UpdateMakeModel(MakeModelID As Integer, Make As String, Model As String) As Integer
        If MakeModelID > 0 AndAlso Make <> "" AndAlso Model <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("UpdateMakeModel", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MakeModelID", SqlDbType.Int).Value = MakeModelID
                C.Parameters.Add("@Make", SqlDbType.NVarChar, 255).Value = Make
                C.Parameters.Add("@Model", SqlDbType.NVarChar, 255).Value = Model

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    Return Convert.ToInt32(R)
                End If

            Catch ex As Exception
                Trace.WriteLine("UpdateMakeModel: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Forwards ID, Make and Model, so the guards of the three-argument overload apply. A Nothing
    ''' object yields 0.
    ''' </summary>
    Public Overloads Function UpdateMakeModel(makeModel As MakeModelIdentity) As Integer
        If makeModel IsNot Nothing Then
            Return UpdateMakeModel(makeModel.ID, makeModel.Make, makeModel.Model)
        End If
    End Function

    ''' <summary>
    ''' Runs the parameterless SynchronizeMakeModels procedure and returns its scalar as text, or an
    ''' empty string on DBNull or error.
    ''' </summary>
    Public Function SynchronizeMakeModels() As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("SynchronizeMakeModels", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("SynchronizeMakeModels: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Creates a role by name and returns its ID. It returns 0 for an empty name, a DBNull scalar
    ''' or a logged error. The trace lines before and after the call let a log show whether the
    ''' insert produced an ID.
    ''' </summary>
    Public Function AddRole(Role As String) As Integer
        Dim result As Integer = 0

        If Role <> "" Then
            Try
                _Connection.Open()
                Trace.WriteLine("AddRole: Adding Role " & Role)
                Dim C As New SqlCommand("AddRole", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Role", SqlDbType.NVarChar, 50).Value = Role

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = Convert.ToInt32(R)
                    Trace.WriteLine("AddRole: Added Role with ID" & result)
                End If

            Catch ex As Exception
                Trace.WriteLine("AddRoleToObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Assigns a role, given by name, to an object identified by MDTID and a type. Type goes
    ''' through CheckType, so any input reaches the procedure as L, M, R or C. Only the role name is
    ''' checked; MDTID is sent unchecked, unlike in the delete methods.
    ''' </summary>
    Public Overloads Function AddRoleToObject(MDTID As Integer, Type As String, Role As String) As String
        Dim result As String = ""

        If Role <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddRoleToObject", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                ' No size is given for this NChar parameter; SqlClient infers it from the
                ' one-character string that CheckType returns.
                C.Parameters.Add("@Type", SqlDbType.NChar).Value = CheckType(Type)
                C.Parameters.Add("@Role", SqlDbType.NVarChar, 50).Value = Role

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("AddRoleToObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same as the name overload, but sends an existing role ID to AddRoleToObjectByID. Overload
    ''' resolution picks this version whenever the third argument is an Integer. IDs of 0 or below
    ''' return an empty string without a database call.
    ''' </summary>
    Public Overloads Function AddRoleToObject(MDTID As Integer, Type As String, RoleID As Integer) As String
        Dim result As String = ""

        If RoleID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddRoleToObjectByID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NChar).Value = CheckType(Type)
                C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("AddRoleToObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function



    ''' <summary>
    ''' Removes every role assignment from one object. MDTID must be positive; otherwise it returns
    ''' an empty string. Type is sent as NVarChar(50) here, where the add methods use NChar, but in
    ''' both cases it holds the single letter from CheckType.
    ''' </summary>
    Public Function DeleteAllRolesFromObject(MDTID As Integer, Type As String) As String
        Dim result As String = ""

        If MDTID > 0 Then
            Try
                _Connection.Open()
                Trace.WriteLine("DeleteAllRolesFromObject: Deleting Roles from " & Type & " ID " & MDTID)

                Dim C As New SqlCommand("DeleteAllRolesFromObject", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = CheckType(Type)

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteAllRolesFromObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Deletes a role definition by ID through DeleteRoleByID. Whether the role's assignments and
    ''' mappings are removed as well is decided by the procedure. IDs of 0 or below return an empty
    ''' string.
    ''' </summary>
    Public Overloads Function DeleteRole(RoleID As Integer) As String
        Dim result As String = ""

        If RoleID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("DeleteRoleByID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteRole: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Deletes a role definition by name and returns the scalar as text. An empty name returns an
    ''' empty string without a database call.
    ''' </summary>
    Public Overloads Function DeleteRole(Role As String) As String
        Dim result As String = ""

        If Role <> "" Then
            Try
                _Connection.Open()
                Dim C As New SqlCommand("DeleteRole", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Role", SqlDbType.NVarChar, 50).Value = Role

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteRole: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes one named role from one object. It needs both a non-empty role and a positive MDTID,
    ''' and the trace line records the role, type and ID before the call.
    ''' </summary>
    Public Overloads Function DeleteRoleFromObject(MDTID As Integer, Type As String, Role As String) As String
        Dim result As String = ""

        If Role <> "" AndAlso MDTID > 0 Then
            Try
                _Connection.Open()

                Trace.WriteLine("DeleteRoleFromObject: Deleting Role " & Role & " from " & Type & " ID " & MDTID)

                Dim C As New SqlCommand("DeleteRoleFromObject", _Connection)
                C.CommandType = CommandType.StoredProcedure

                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = CheckType(Type)
                C.Parameters.Add("@Role", SqlDbType.NVarChar, 50).Value = Role

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteRoleFromObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result


    End Function

    ''' <summary>
    ''' ID variant of the role removal, returning Integer. The scalar's text is converted to Integer
    ''' on assignment, so the procedure's result must be numeric text. Otherwise the conversion
    ''' error is logged and 0 is returned, the same as when the guard fails.
    ''' </summary>
    Public Overloads Function DeleteRoleFromObject(MDTID As Integer, Type As String, RoleID As Integer) As Integer
        Dim result As Integer = 0

        If RoleID > 0 AndAlso MDTID > 0 Then
            Try
                _Connection.Open()

                Trace.WriteLine("DeleteRoleFromObject: Deleting Role " & RoleID & " from " & Type & " ID " & MDTID)

                Dim C As New SqlCommand("DeleteRoleFromObjectByID", _Connection)
                C.CommandType = CommandType.StoredProcedure

                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = CheckType(Type)
                C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteRoleFromObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result

    End Function

    ''' <summary>
    ''' Reads one role by ID. Unlike GetComputer, there is no positive-ID guard, so any ID is sent.
    ''' The result is a new RoleIdentity, never Nothing; it is left unfilled when no row comes back
    ''' or an error is logged.
    ''' </summary>
    Public Function GetRole(RoleID As Integer) As RoleIdentity
        Dim result As New RoleIdentity
        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetRole", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID

            Dim reader = C.ExecuteReader
            Dim Role As New RoleIdentity

            If reader.HasRows Then
                reader.Read()
                Role.ID = Convert.ToInt32(reader.Item("ID"))
                Role.Role = reader.Item("Role").ToString
            End If

            result = Role

        Catch ex As Exception
            Trace.WriteLine("GetRole: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Maps a role name to its ID. An empty name, no match, DBNull or a logged error give 0, and
    ''' the trace lines show the lookup and the ID found.
    ''' </summary>
    Public Function GetRoleID(Role As String) As Integer
        Dim result As Integer = 0

        If Role <> "" Then
            Try
                _Connection.Open()
                Trace.WriteLine("GetRoleID: Get RoleID for Role " & Role)

                Dim C As New SqlCommand("GetRoleID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Role", SqlDbType.NVarChar, 50).Value = Role

                Dim R = C.ExecuteScalar

                If IsDBNull(R) = False Then
                    result = Convert.ToInt32(R)
                    Trace.WriteLine("GetRoleID: Found RoleID " & result)
                End If

            Catch ex As Exception
                Trace.WriteLine("GetRoleID: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads every role. The list is assigned to result only after the loop ends, so an error
    ''' partway through returns an empty list.
    ''' </summary>
    Public Function GetRoles() As List(Of RoleIdentity)
        Dim result As New List(Of RoleIdentity)
        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetRoles", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim reader = C.ExecuteReader
            Dim Roles As New List(Of RoleIdentity)
            While reader.Read
                Dim Role As New RoleIdentity

                Role.ID = Convert.ToInt32(reader.Item("ID"))
                Role.Role = reader.Item("Role").ToString

                Roles.Add(Role)
            End While

            result = Roles

        Catch ex As Exception
            Trace.WriteLine("GetRoles: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Renames the role with the given ID. It needs a positive ID and a non-empty name, and returns
    ''' the scalar as text or an empty string.
    ''' </summary>
    Public Function UpdateRole(RoleID As Integer, Role As String) As String
        Dim result As String = ""

        If RoleID > 0 AndAlso Role <> "" Then
            Try
                _Connection.Open()
                Trace.WriteLine("UpdateRole: Updating Role " & RoleID & " to " & Role)

                Dim C As New SqlCommand("UpdateRole", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID
                C.Parameters.Add("@Role", SqlDbType.NVarChar, 50).Value = Role

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteAllRolesFromObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs the parameterless SynchronizeRoles procedure and returns its scalar as text, or an
    ''' empty string on DBNull or error.
    ''' </summary>
    Public Function SynchronizeRoles() As String
        Dim result As String = ""

        Try
            _Connection.Open()
            Trace.WriteLine("SynchronizeRoles: Synchronizing Roles")

            Dim C As New SqlCommand("SynchronizeRoles", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("SynchronizeRoles: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Links a role ID to an ARPName value. No argument is checked here, so empty names and IDs of
    ''' 0 or below reach the procedure, which has to handle them.
    ''' </summary>
    Public Function AddRoleMapping(RoleID As Integer, ARPName As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("AddRoleMapping", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID
            C.Parameters.Add("@ARPName", SqlDbType.NVarChar, 255).Value = ARPName

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("AddRoleMapping: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes every ARPName mapping of one role ID and returns the scalar as text. No guard is
    ''' applied to RoleID.
    ''' </summary>
    Public Function DeleteAllRoleMappings(RoleID As Integer) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteAllRoleMappings", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteAllRoleMappings: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes the single mapping between a role ID and an ARPName value. Neither argument is
    ''' checked before the call.
    ''' </summary>
    Public Function DeleteRoleMapping(RoleID As Integer, ARPName As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteRoleMapping", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID
            C.Parameters.Add("@ARPName", SqlDbType.NVarChar, 255).Value = ARPName

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteRoleMapping: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads every role mapping. Each item carries the mapping ID, the role as text and the
    ''' ARPName. An error yields an empty list, because result is only replaced after the whole read
    ''' succeeds.
    ''' </summary>
    Public Function GetRoleMappings() As List(Of RoleMapping)
        Dim result As New List(Of RoleMapping)

        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetRoleMappings", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim reader As SqlDataReader = C.ExecuteReader
            Dim list As New List(Of RoleMapping)

            While reader.Read
                Dim item As New RoleMapping

                item.ID = Convert.ToInt32(reader.Item("ID"))
                item.Role = reader.Item("Role").ToString
                item.ARPName = reader.Item("ARPName").ToString

                list.Add(item)
            End While

            result = list

        Catch ex As Exception
            Trace.WriteLine("GetRoleMappings: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same row shape as the parameterless overload, filtered to one role by
    ''' GetRoleMappingsForRole. Adding the parameter before setting CommandType makes no difference,
    ''' because both only take effect when the command runs.
    ''' </summary>
    Public Function GetRoleMappings(RoleID As Integer) As List(Of RoleMapping)
        Dim result As New List(Of RoleMapping)

        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetRoleMappingsForRole", _Connection)
            C.Parameters.Add("@RoleID", SqlDbType.Int).Value = RoleID
            C.CommandType = CommandType.StoredProcedure

            Dim reader As SqlDataReader = C.ExecuteReader
            Dim list As New List(Of RoleMapping)

            While reader.Read
                Dim item As New RoleMapping

                item.ID = Convert.ToInt32(reader.Item("ID"))
                item.Role = reader.Item("Role").ToString
                item.ARPName = reader.Item("ARPName").ToString

                list.Add(item)
            End While

            result = list

        Catch ex As Exception
            Trace.WriteLine("GetRoleMappings: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Creates a package by name and returns its ID. It returns 0 for an empty name, a DBNull
    ''' scalar or a logged error.
    ''' </summary>
    Public Function AddPackage(Package As String) As Integer
        Dim result As Integer = 0

        If Package <> "" Then
            Try
                _Connection.Open()
                Trace.WriteLine("AddPackage: Adding Package " & Package)

                Dim C As New SqlCommand("AddPackage", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Package", SqlDbType.NVarChar, 50).Value = Package

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = Convert.ToInt32(R)
                    Trace.WriteLine("AddPackage: Added PackageID " & result)
                End If

            Catch ex As Exception
                Trace.WriteLine("AddPackage: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Assigns a package, given by name, to an object identified by MDTID and a type normalised
    ''' through CheckType. Only the package name is checked; MDTID is sent unchecked.
    ''' </summary>
    Public Overloads Function AddPackageToObject(MDTID As Integer, Type As String, Package As String) As String
        Dim result As String = ""

        If Package <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddPackageToObject", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NChar).Value = CheckType(Type)
                C.Parameters.Add("@Package", SqlDbType.NVarChar, 50).Value = Package

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("AddPackageToObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Sends an existing package ID to AddPackageToObjectByID; an Integer third argument selects
    ''' this overload. IDs of 0 or below return an empty string without a database call.
    ''' </summary>
    Public Overloads Function AddPackageToObject(MDTID As Integer, Type As String, PackageID As Integer) As String
        Dim result As String = ""

        If PackageID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddPackageToObjectByID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NChar).Value = CheckType(Type)
                C.Parameters.Add("@PackageID", SqlDbType.Int).Value = PackageID

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("AddPackageToObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes every package assignment from one object. MDTID must be positive, and Type is
    ''' reduced to a single letter by CheckType.
    ''' </summary>
    Public Function DeleteAllPackagesFromObject(MDTID As Integer, Type As String) As String
        Dim result As String = ""

        If MDTID > 0 Then
            Try
                _Connection.Open()
                Trace.WriteLine("DeleteAllPackagesFromObject: Deleting Packages from " & Type & " ID " & MDTID)

                Dim C As New SqlCommand("DeleteAllPackagesFromObject", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = CheckType(Type)

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeleteAllPackagesFromObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Deletes a package definition by ID through DeletePackageByID. IDs of 0 or below return an
    ''' empty string.
    ''' </summary>
    Public Overloads Function DeletePackage(PackageID As Integer) As String
        Dim result As String = ""

        If PackageID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("DeletePackageByID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@PackageID", SqlDbType.Int).Value = PackageID

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeletePackage: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Deletes a package definition by name. An empty name returns an empty string without a
    ''' database call.
    ''' </summary>
    Public Overloads Function DeletePackage(Package As String) As String
        Dim result As String = ""

        If Package <> "" Then
            Try
                _Connection.Open()
                Dim C As New SqlCommand("DeletePackage", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Package", SqlDbType.NVarChar, 50).Value = Package

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeletePackage: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes one named package from one object. It needs both a non-empty package name and a
    ''' positive MDTID.
    ''' </summary>
    Public Overloads Function DeletePackageFromObject(MDTID As Integer, Type As String, Package As String) As String
        Dim result As String = ""

        If Package <> "" AndAlso MDTID > 0 Then
            Try
                _Connection.Open()

                Trace.WriteLine("DeletePackageFromObject: Deleting Package " & Package & " from " & Type & " ID " & MDTID)
                Dim C As New SqlCommand("DeletePackageFromObject", _Connection)
                C.CommandType = CommandType.StoredProcedure

                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = CheckType(Type)
                C.Parameters.Add("@Package", SqlDbType.NVarChar, 50).Value = Package

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeletePackageFromObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' ID variant of the package removal. Unlike the matching role method, it returns the scalar as
    ''' text. It needs a positive PackageID and a positive MDTID.
    ''' </summary>
    Public Overloads Function DeletePackageFromObject(MDTID As Integer, Type As String, PackageID As Integer) As String
        Dim result As String = ""

        If PackageID > 0 AndAlso MDTID > 0 Then
            Try
                _Connection.Open()

                Trace.WriteLine("DeletePackageFromObject: Deleting Package " & PackageID & " from " & Type & " ID " & MDTID)
                Dim C As New SqlCommand("DeletePackageFromObjectByID", _Connection)
                C.CommandType = CommandType.StoredProcedure

                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = CheckType(Type)
                C.Parameters.Add("@PackageID", SqlDbType.Int).Value = PackageID

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("DeletePackageFromObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads one package by ID and copies the Package column into the Name property. There is no ID
    ''' guard. The result is a new Package, never Nothing, left unfilled when no row comes back or
    ''' an error is logged.
    ''' </summary>
    Public Function GetPackage(PackageID As Integer) As Package
        Dim result As New Package
        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetPackage", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@PackageID", SqlDbType.Int).Value = PackageID

            Dim reader = C.ExecuteReader
            Dim RoleIdentity As New Package

            If reader.HasRows Then
                reader.Read()
                RoleIdentity.ID = Convert.ToInt32(reader.Item("ID"))
                RoleIdentity.Name = reader.Item("Package").ToString
            End If

            result = RoleIdentity

        Catch ex As Exception
            Trace.WriteLine("GetPackage: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Maps a package name to its ID. An empty name, no match, DBNull or a logged error give 0.
    ''' </summary>
    Public Function GetPackageID(Package As String) As Integer
        Dim result As Integer = 0

        If Package <> "" Then
            Try
                _Connection.Open()
                Trace.WriteLine("GetPackageID: Get PackageID for Package " & Package)

                Dim C As New SqlCommand("GetPackageID", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@Package", SqlDbType.NVarChar, 50).Value = Package

                Dim R = C.ExecuteScalar

                If IsDBNull(R) = False Then
                    result = Convert.ToInt32(R)
                    Trace.WriteLine("GetPackageID: Found PackageID " & result)
                End If

            Catch ex As Exception
                Trace.WriteLine("GetPackageID: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads every package, mapping the Package column to Name. The list is published only after
    ''' the loop ends, so an error returns an empty list.
    ''' </summary>
    Public Function GetPackages() As List(Of Package)
        Dim result As New List(Of Package)
        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetPackages", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim reader = C.ExecuteReader
            Dim roleIdentities As New List(Of Package)
            While reader.Read
                Dim RoleIdentity As New Package

                RoleIdentity.ID = Convert.ToInt32(reader.Item("ID"))
                RoleIdentity.Name = reader.Item("Package").ToString

                roleIdentities.Add(RoleIdentity)
            End While

            result = roleIdentities

        Catch ex As Exception
            Trace.WriteLine("GetPackages: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Renames the package with the given ID. result is declared without a value, so the function
    ''' returns Nothing, not an empty string, when the guard fails, the scalar is DBNull or an error
    ''' is logged.
    ''' </summary>
    Public Overloads Function UpdatePackage(PackageID As Integer, Package As String) As String
        Dim result As String

        If PackageID > 0 AndAlso Package <> "" Then
            Try
                _Connection.Open()
                Trace.WriteLine("UpdatePackage: Updating Package " & PackageID & " to " & Package)

                Dim C As New SqlCommand("UpdatePackage", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@PackageID", SqlDbType.Int).Value = PackageID
                C.Parameters.Add("@Package", SqlDbType.NVarChar, 50).Value = Package

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("UpdatePackage: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function


    ''' <summary>
    ''' Returns a Boolean. Convert.ToBoolean turns a numeric scalar into True when it is non-zero,
    ''' so 1 gives True and 0 gives False. DBNull or a logged error leaves False.
    ''' </summary>
    Public Function SynchronizePackages() As Boolean
        Dim result As Boolean = False

        Try
            _Connection.Open()
            Trace.WriteLine("SynchronizePackages: Synchronizing Packages")

            Dim C As New SqlCommand("SynchronizePackages", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = Convert.ToBoolean(R)
            End If

        Catch ex As Exception
            Trace.WriteLine("SynchronizePackages: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Links a package to an ARPName value. It is keyed by package name, where role mappings use
    ''' the role ID, and no argument is checked before the call.
    ''' </summary>
    Public Function AddPackageMapping(Package As String, ARPName As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("AddPackageMapping", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@Package", SqlDbType.NVarChar, 255).Value = Package
            C.Parameters.Add("@ARPName", SqlDbType.NVarChar, 255).Value = ARPName

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("AddPackageMapping: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes every ARPName mapping of the named package. No guard is applied, so an empty name is
    ''' sent as is.
    ''' </summary>
    Public Function DeleteAllPackageMappings(Package As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteAllPackageMappings", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@Package", SqlDbType.NVarChar, 255).Value = Package

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteAllPackageMappings: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes the single mapping between a package name and an ARPName value. Neither argument is
    ''' checked.
    ''' </summary>
    Public Function DeletePackageMapping(Package As String, ARPName As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeletePackageMapping", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@Package", SqlDbType.NVarChar, 255).Value = Package
            C.Parameters.Add("@ARPName", SqlDbType.NVarChar, 255).Value = ARPName

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeletePackageMapping: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads one named setting for an object whose type is normalised through CheckType. The scalar
    ''' is assigned directly to the String result, so a procedure that returns no row yields
    ''' Nothing. An empty setting name returns "" without a database call.
    ''' </summary>
    Public Function GetSetting(MDTID As Integer, Type As String, Setting As String) As String
        Dim result As String = ""

        If Setting <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("GetSetting", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NChar).Value = CheckType(Type)
                C.Parameters.Add("@Setting", SqlDbType.NVarChar, 255).Value = Setting

                result = C.ExecuteScalar()

            Catch ex As Exception
                Trace.WriteLine("GetSetting: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Writes one named setting for an object and returns the scalar as text. The value is limited
    ''' to 255 characters. An empty setting name returns an empty string without a database call.
    ''' </summary>
    Public Function SetSetting(MDTID As Integer, Type As String, Setting As String, Value As String) As String
        Dim result As String = ""

        If Setting <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("SetSetting", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NChar).Value = CheckType(Type)
                C.Parameters.Add("@Setting", SqlDbType.NVarChar, 255).Value = Setting
                C.Parameters.Add("@Value", SqlDbType.NVarChar, 255).Value = Value

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("SetSetting: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Creates the default settings for an object. Type is passed unchanged, not through CheckType,
    ''' so the caller has to supply the exact form the procedure expects; "Computer" is sent as the
    ''' whole word, not as "C".
    ''' </summary>
    Public Function AddDefaultSettings(MDTID As Integer, Type As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("AddDefaultSettings", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
            C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = Type

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("AddDefaultSettings: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes all settings of an object. As in AddDefaultSettings, Type is sent unchanged, and
    ''' neither MDTID nor Type is checked.
    ''' </summary>
    Public Function DeleteSettingsFromObject(MDTID As Integer, Type As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteSettingsFromObject", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
            C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = Type

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteSettingsFromObject: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Reads a custom setting for an object. The parameters are added in a different order from
    ''' SetCustomSetting, which does not matter because stored-procedure parameters are matched by
    ''' name.
    ''' </summary>
    Public Function GetCustomSetting(MDTID As Integer, Type As String, Setting As String) As String
        Dim result As String = ""

        If Setting <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("GetCustomSetting", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Setting", SqlDbType.NVarChar, 255).Value = Setting
                C.Parameters.Add("@Type", SqlDbType.NChar).Value = CheckType(Type)

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("GetCustomSetting: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Writes a custom setting for an object, with Type normalised by CheckType. An empty setting
    ''' name returns an empty string without a database call.
    ''' </summary>
    Public Function SetCustomSetting(MDTID As Integer, Type As String, Setting As String, Value As String) As String
        Dim result As String = ""

        If Setting <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("SetCustomSetting", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NChar).Value = CheckType(Type)
                C.Parameters.Add("@Setting", SqlDbType.NVarChar, 255).Value = Setting
                C.Parameters.Add("@Value", SqlDbType.NVarChar, 255).Value = Value

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = R.ToString
                End If

            Catch ex As Exception
                Trace.WriteLine("SetCustomSetting: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result

    End Function

    ''' <summary>
    ''' Assigns an application to an object and returns the scalar as a Boolean, where a non-zero
    ''' number gives True. An empty application name, a DBNull scalar or a logged error leaves
    ''' False. The success line is only traced when a value came back.
    ''' </summary>
    Public Function AddApplicationToObject(MDTID As Integer, Type As String, Application As String) As Boolean
        Dim result As Boolean = False

        If Application <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddApplicationToObject", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = CheckType(Type)
                C.Parameters.Add("@Application", SqlDbType.NVarChar, 50).Value = Application

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = Convert.ToBoolean(R)
                    Trace.WriteLine("AddApplicationToObject: added application " & Application & " to " & Type & " " & MDTID)
                End If

            Catch ex As Exception
                Trace.WriteLine("AddApplicationToObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes every application from an object. Type is sent as given, not through CheckType, and
    ''' there is no guard on either argument.
    ''' </summary>
    Public Function DeleteAllApplicationsFromObject(MDTID As Integer, Type As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteAllApplicationsFromObject", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
            C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = Type

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteAllApplicationsFromObject: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes one application from an object. Type is sent as given, and neither argument is
    ''' checked before the call.
    ''' </summary>
    Public Function DeleteApplicationFromObject(MDTID As Integer, Type As String, Application As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteApplicationFromObject", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
            C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = Type
            C.Parameters.Add("@Application", SqlDbType.NVarChar, 255).Value = Application

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If
        Catch ex As Exception
            Trace.WriteLine("DeleteApplicationFromObject: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Assigns an administrator to an object and returns the scalar as a Boolean. An empty name, a
    ''' DBNull scalar or a logged error leaves False.
    ''' </summary>
    Public Function AddAdministratorToObject(MDTID As Integer, Type As String, Administrator As String) As Boolean
        Dim result As Boolean = False

        If Administrator <> "" Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddAdministratorToObject", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
                C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = CheckType(Type)
                C.Parameters.Add("@Administrator", SqlDbType.NVarChar, 50).Value = Administrator

                Dim R = C.ExecuteScalar()

                If IsDBNull(R) = False Then
                    result = Convert.ToBoolean(R)
                    Trace.WriteLine("AddAdministratorToObject: added Administrator " & Administrator & " to " & Type & " " & MDTID)
                End If

            Catch ex As Exception
                Trace.WriteLine("AddAdministratorToObject: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes every administrator from an object. Type is passed unchanged, and no argument is
    ''' checked.
    ''' </summary>
    Public Function DeleteAllAdministratorsFromObject(MDTID As Integer, Type As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteAllAdministratorsFromObject", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
            C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = Type

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteAllAdministratorsFromObject: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Removes one administrator from an object. Type is passed unchanged, and neither argument is
    ''' checked.
    ''' </summary>
    Public Function DeleteAdministratorFromObject(MDTID As Integer, Type As String, Administrator As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteAdministratorFromObject", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@MDTID", SqlDbType.Int).Value = MDTID
            C.Parameters.Add("@Type", SqlDbType.NVarChar, 50).Value = Type
            C.Parameters.Add("@Administrator", SqlDbType.NVarChar, 255).Value = Administrator

            Dim R = C.ExecuteScalar()

            If IsDBNull(R) = False Then
                result = R.ToString
            End If
        Catch ex As Exception
            Trace.WriteLine("DeleteAdministratorFromObject: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads the Administrators column of every row into a list of strings. Names added before an
    ''' error stay in the returned list, so a logged failure can still return a partial list.
    ''' </summary>
    Public Function GetAdministrators() As List(Of String)
        Dim result As New List(Of String)

        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetAdministrators", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim reader As SqlDataReader = C.ExecuteReader()
            While reader.Read
                result.Add(reader.Item("Administrators").ToString)
                Trace.WriteLine("GetAdministrators: Added " & reader.Item("Administrators").ToString & " to list of Administrators")
            End While

        Catch ex As Exception
            Trace.WriteLine("DeleteAdministratorFromObject: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function


    ''' <summary>
    ''' Adds a gateway value to a location and returns the scalar as text. Neither the location ID
    ''' nor the gateway string is checked.
    ''' </summary>
    Public Function AddDefaultGateway(LocationID As Integer, DefaultGateway As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("AddDefaultGateway", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@LocationID", SqlDbType.Int).Value = LocationID
            C.Parameters.Add("@DefaultGateway", SqlDbType.NVarChar, 50).Value = DefaultGateway

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("AddDefaultGateway: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Deletes a gateway by its value alone, with no location, so the procedure decides which rows
    ''' match.
    ''' </summary>
    Public Function DeleteDefaultGateway(DefaultGateway As String) As String
        Dim result As String = ""

        Try
            _Connection.Open()

            Dim C As New SqlCommand("DeleteDefaultGateway", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@DefaultGateway", SqlDbType.NVarChar, 50).Value = DefaultGateway

            Dim R = C.ExecuteScalar

            If IsDBNull(R) = False Then
                result = R.ToString
            End If

        Catch ex As Exception
            Trace.WriteLine("DeleteDefaultGateway: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads every gateway. Each item's LocationID comes from the ID column of the result, so that
    ''' column has to be non-null. The list is published only after the loop ends.
    ''' </summary>
    Public Function GetDefaultGateways() As List(Of DefaultGateway)
        Dim result As New List(Of DefaultGateway)

        Try
            _Connection.Open()

            Dim C As New SqlCommand("GetDefaultGateways", _Connection)
            C.CommandType = CommandType.StoredProcedure

            Dim reader As SqlDataReader = C.ExecuteReader
            Dim list As New List(Of DefaultGateway)

            While reader.Read
                Dim item As New DefaultGateway

                item.LocationID = Convert.ToInt32(reader.Item("ID"))
                item.DefaultGateway = reader.Item("DefaultGateway")

                list.Add(item)
            End While

            result = list

        Catch ex As Exception
            Trace.WriteLine("GetDefaultGateways: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Reads the gateways of one location. GetLocation and GetLocations call it while the
    ''' connection is already open, so it opens the connection only when it is not open. Its Finally
    ''' closes the connection in every case, so the caller finds it closed on return.
    ''' </summary>
    Public Function GetDefaultGatewaysForLocation(LocationID As Integer) As List(Of DefaultGateway)
        Dim result As New List(Of DefaultGateway)

        Try
            ' Testing State instead of calling Open unconditionally avoids the exception that Open
            ' raises on a connection that is already open.
            If _Connection.State <> ConnectionState.Open Then _Connection.Open()

            Dim C As New SqlCommand("GetDefaultGatewaysForLocation", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@LocationID", SqlDbType.Int).Value = LocationID

            Dim reader As SqlDataReader = C.ExecuteReader
            Dim list As New List(Of DefaultGateway)

            While reader.Read
                Dim item As New DefaultGateway

                item.LocationID = Convert.ToInt32(reader.Item("ID"))
                item.DefaultGateway = reader.Item("DefaultGateway")

                list.Add(item)
            End While

            result = list

        Catch ex As Exception
            Trace.WriteLine("GetDefaultGatewaysForLocation: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Inserts a task sequence from an object. The scalar is converted to Integer on return. A
    ''' Nothing argument or a logged error ends without Return and yields 0. Enabled is a Boolean
    ''' placed in a TinyInt parameter and is sent as 1 or 0.
    ''' </summary>
    Public Overloads Function AddSCCMTaskSequence(NewTS As SCCMTaskSequence) As Integer
        If NewTS IsNot Nothing Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("AddSCCMTaskSequence", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@TaskSequenceID", SqlDbType.NVarChar, 10).Value = NewTS.TaskSequenceID
                C.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = NewTS.Name
                C.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = NewTS.Description
                C.Parameters.Add("@CollectionID", SqlDbType.NVarChar, 10).Value = NewTS.CollectionID
                C.Parameters.Add("@AdvertisementID", SqlDbType.NVarChar, 10).Value = NewTS.AdvertisementID
                C.Parameters.Add("@Enabled", SqlDbType.TinyInt).Value = NewTS.Enabled

                Return C.ExecuteScalar()

            Catch ex As Exception
                Trace.WriteLine("AddSCCMTaskSequence: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Field-based insert with no guard at all, so empty strings are sent as given. The ID text
    ''' fields are limited to 10 characters and Name to 50.
    ''' </summary>
    Public Overloads Function AddSCCMTaskSequence(TaskSequenceID As String, Name As String, Description As String, CollectionID As String, AdvertisementID As String, Enabled As Boolean) As Integer
        Try
            _Connection.Open()

            Dim C As New SqlCommand("AddSCCMTaskSequence", _Connection)
            C.CommandType = CommandType.StoredProcedure
            C.Parameters.Add("@TaskSequenceID", SqlDbType.NVarChar, 10).Value = TaskSequenceID
            C.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = Name
            C.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = Description
            C.Parameters.Add("@CollectionID", SqlDbType.NVarChar, 10).Value = CollectionID
            C.Parameters.Add("@AdvertisementID", SqlDbType.NVarChar, 10).Value = AdvertisementID
            C.Parameters.Add("@Enabled", SqlDbType.TinyInt).Value = Enabled

            Return C.ExecuteScalar()

        Catch ex As Exception
            Trace.WriteLine("AddSCCMTaskSequence: Unhandled Error occured. " & ex.ToString)
        Finally
            _Connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a task sequence by its numeric key and returns ExecuteNonQuery's count of affected
    ''' rows as reported by the procedure. IDs of 0 or below and logged errors yield 0.
    ''' </summary>
    Public Overloads Function DeleteSCCMTaskSequence(SCCMTaskSequenceID As Integer) As Integer

        If SCCMTaskSequenceID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("DeleteSCCMTaskSequence", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@SCCMTaskSequenceID", SqlDbType.Int).Value = SCCMTaskSequenceID

                Return C.ExecuteNonQuery()

            Catch ex As Exception
                Trace.WriteLine("DeleteSCCMTaskSequence: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If
    End Function

    ''' <summary>
    ''' Reads one task sequence. It opens the connection only when it is closed, yet its Finally
    ''' closes it, so a caller that held the connection open finds it closed afterwards. The result
    ''' is a new SCCMTaskSequence, never Nothing.
    ''' </summary>
    Public Overloads Function GetSCCMTaskSequence(SCCMTaskSequenceID As Integer) As SCCMTaskSequence
        Dim result As New SCCMTaskSequence

        If SCCMTaskSequenceID > 0 Then
            Try
                If _Connection.State <> ConnectionState.Open Then _Connection.Open()

                Dim C As New SqlCommand("GetSCCMTaskSequence", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("SCCMTaskSequenceID", SqlDbType.Int).Value = SCCMTaskSequenceID

                Dim reader = C.ExecuteReader
                Dim TS As New SCCMTaskSequence

                If reader.HasRows Then
                    reader.Read()
                    TS.SCCMTaskSequenceID = Convert.ToInt32(reader.Item("SCCMTaskSequenceID"))
                    TS.TaskSequenceID = reader.Item("TaskSequenceID").ToString
                    TS.Name = reader.Item("Name").ToString
                    TS.Description = reader.Item("Description").ToString
                    TS.CollectionID = reader.Item("CollectionID").ToString
                    TS.AdvertisementID = reader.Item("AdvertisementID").ToString
                    ' Enabled is read through Convert.ToBoolean, so a stored 1 becomes True and 0
                    ' becomes False.
                    TS.Enabled = Convert.ToBoolean(reader.Item("Enabled"))
                End If

                result = TS

            Catch ex As Exception
                Trace.WriteLine("GetSCCMTaskSequence: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If
        Return result
    End Function

    ''' <summary>
    ''' Lists task sequences. The optional Enabled argument, True by default, is sent as
    ''' EnabledOnly, and the procedure decides how it filters. This method has no Try block, so any
    ''' exception reaches the caller, and in that case the Close at the end is not reached.
    ''' </summary>
    Public Function GetSCCMTaskSequences(Optional Enabled As Boolean = True) As List(Of SCCMTaskSequence)
        Dim result As New List(Of SCCMTaskSequence)

        If _Connection.State <> ConnectionState.Open Then _Connection.Open()

        Dim C As New SqlCommand("GetSCCMTaskSequences", _Connection)
        C.CommandType = CommandType.StoredProcedure
        C.Parameters.Add("EnabledOnly", SqlDbType.TinyInt).Value = Enabled

        Dim reader = C.ExecuteReader
        Dim TSs As New List(Of SCCMTaskSequence)
        While reader.Read
            Dim TS As New SCCMTaskSequence

            TS.SCCMTaskSequenceID = Convert.ToInt32(reader.Item("SCCMTaskSequenceID"))
            TS.TaskSequenceID = reader.Item("TaskSequenceID").ToString
            TS.Name = reader.Item("Name").ToString
            TS.Description = reader.Item("Description").ToString
            TS.CollectionID = reader.Item("CollectionID").ToString
            TS.AdvertisementID = reader.Item("AdvertisementID").ToString
            TS.Enabled = Convert.ToBoolean(reader.Item("Enabled"))

            TSs.Add(TS)
        End While

        ' The list is assigned only after every row has been read; there is no path that returns a
        ' partial list.
        result = TSs

        _Connection.Close()

        Return result

    End Function

    ''' <summary>
    ''' Updates a task sequence from an object and returns the affected-row count. Unlike the field
    ''' overload, it sends the object's SCCMTaskSequenceID without checking that it is positive. A
    ''' Nothing argument or a logged error yields 0.
    ''' </summary>
    Public Overloads Function UpdateSCCMTaskSequence(NewTS As SCCMTaskSequence) As Integer
        If NewTS IsNot Nothing Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("UpdateSCCMTaskSequence", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@SCCMTaskSequenceID", SqlDbType.Int).Value = NewTS.SCCMTaskSequenceID
                C.Parameters.Add("@TaskSequenceID", SqlDbType.NVarChar, 10).Value = NewTS.TaskSequenceID
                C.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = NewTS.Name
                C.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = NewTS.Description
                C.Parameters.Add("@CollectionID", SqlDbType.NVarChar, 10).Value = NewTS.CollectionID
                C.Parameters.Add("@AdvertisementID", SqlDbType.NVarChar, 10).Value = NewTS.AdvertisementID
                C.Parameters.Add("@Enabled", SqlDbType.TinyInt).Value = NewTS.Enabled

                Return C.ExecuteNonQuery()

            Catch ex As Exception
                Trace.WriteLine("UpateSCCMTaskSequence: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

    End Function

    ''' <summary>
    ''' Field-based update. It needs a positive SCCMTaskSequenceID and otherwise yields 0. It
    ''' returns ExecuteNonQuery's affected-row count, and Enabled is sent as 1 or 0.
    ''' </summary>
    Public Overloads Function UpdateSCCMTaskSequence(SCCMTaskSequenceID As Integer, TaskSequenceID As String, Name As String, Description As String, CollectionID As String, AdvertisementID As String, Enabled As Boolean) As Integer

        If SCCMTaskSequenceID > 0 Then
            Try
                _Connection.Open()

                Dim C As New SqlCommand("UpdateSCCMTaskSequence", _Connection)
                C.CommandType = CommandType.StoredProcedure
                C.Parameters.Add("@SCCMTaskSequenceID", SqlDbType.Int).Value = SCCMTaskSequenceID
                C.Parameters.Add("@TaskSequenceID", SqlDbType.NVarChar, 10).Value = TaskSequenceID
                C.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = Name
                C.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = Description
                C.Parameters.Add("@CollectionID", SqlDbType.NVarChar, 10).Value = CollectionID
                C.Parameters.Add("@AdvertisementID", SqlDbType.NVarChar, 10).Value = AdvertisementID
                C.Parameters.Add("@Enabled", SqlDbType.TinyInt).Value = Enabled

                Return C.ExecuteNonQuery()

            Catch ex As Exception
                Trace.WriteLine("UpateSCCMTaskSequence: Unhandled Error occured. " & ex.ToString)
            Finally
                _Connection.Close()
            End Try
        End If

    End Function


#Region "Private Methods"

    ''' <summary>
    ''' Only the first character decides the result, and the match is case-sensitive. "Location"
    ''' gives "L", "Make" gives "M", "Role" gives "R", "role" gives "C" because a lowercase r is not
    ''' matched, and Nothing or "" gives "C" through the Else branch.
    ''' </summary>
    Private Function CheckType(Type As String) As String
        ''-----------------------------------------------------------------------
        ''* FUNCTION:    CheckType
        ''*
        ''* PURPOSE:     Checks if entered type is a valid type for MDT, 
        ''*              otherwise defaults to C (Computer)
        ''*
        ''* INPUT:       Type            Type to check
        ''*
        ''* RETURNS:     String          Validated Type

        If Type <> "" Then
            ' Left takes at most one character and never fails here, because the test above has
            ' already excluded empty and Nothing input.
            Select Case Left(Type, 1)
                Case "L"
                    Return "L"
                Case "M"
                    Return "M"
                Case "R"
                    Return "R"
                Case Else
                    Return "C"
            End Select
        Else
            Return "C"
        End If
    End Function

#End Region

End Class
