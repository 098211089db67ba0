Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports SelraVik.Deployment.MDT

' Creates an MDT database on the given server (the SQL Server stand-in by default), then adds, finds,
' updates and deletes a computer through the Controller and reads its roles.
Module Program

    Sub Main(args As String())
        ' In SqlClient, "host,port" selects the port, here 14330.
        Dim server = If(args.Length > 0, args(0), "127.0.0.1,14330")
        ' The time suffix gives each run a fresh database name.
        Dim name = If(args.Length > 1, args(1), "MDTExample" & DateTime.Now.ToString("HHmmss"))
        ' The connection string ends with "Initial Catalog=" so a database name can be appended:
        ' master to create the database, then the new one.
        Dim login = "Data Source=" & server & ";User ID=sa;Password=sa;Initial Catalog="

        Using connection As New SqlConnection(login & "master")
            connection.Open()
            ' The name is wrapped in brackets so that any characters in it can be used.
            Call New SqlCommand("CREATE DATABASE [" & name & "]", connection).ExecuteNonQuery()
        End Using
        Using connection As New SqlConnection(login & name)
            connection.Open()
            For Each script In {"BDDAdminDB.sql", "SelraVikDeploymentMDT.sql"}
                ' Scripts run in the listed order, split on lines holding only GO. GO is a batch
                ' separator for client tools, not T-SQL, so each batch is sent as its own command.
                For Each batch In Regex.Split(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, script)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    ' Whitespace-only pieces are skipped because an empty command text cannot be
                    ' executed.
                    If batch.Trim <> "" Then Call New SqlCommand(batch, connection).ExecuteNonQuery()
                Next
            Next
        End Using
        Console.WriteLine("Created database " & name & " on " & server)

        Dim MDT As New Controller(login & name)
        ' The returned ID is used by every later call on this computer.
        Dim id = MDT.AddComputer("SN-0001", "AT-0001", "00:15:5D:00:00:01", "", "Example computer")
        Console.WriteLine("AddComputer: ID " & id)
        MDT.AddRole("Workstation")
        ' The object type is given here as "Computer" and below as "C"; the tests accept both
        ' forms.
        MDT.AddRoleToObject(id, "Computer", "Workstation")
        ' Empty strings leave the serial number, asset tag and UUID out of the search, so the
        ' lookup matches on MAC only.
        Console.WriteLine("GetComputerID by MAC: " & MDT.GetComputerID("", "", "00:15:5D:00:00:01", ""))
        Console.WriteLine("UpdateComputerByID: " & MDT.UpdateComputerByID(id, "SN-0001", "AT-0002", "00:15:5D:00:00:01", "", "Renamed"))
        Dim computer = MDT.GetComputer(id)
        Console.WriteLine("GetComputer: " & computer.SerialNumber & ", " & computer.AssetTag & ", " & computer.MacAddress & ", " & computer.Description)
        Console.WriteLine("Roles: " & String.Join(", ", MDT.GetComputerRoles("SN-0001", "", "", "")))
        ' Role links are removed before the computer itself is deleted.
        MDT.DeleteAllRolesFromObject(id, "C")
        Console.WriteLine("DeleteComputer: " & MDT.DeleteComputer(id))
        Console.WriteLine("Computers left: " & MDT.GetComputers.Count)
    End Sub

End Module
