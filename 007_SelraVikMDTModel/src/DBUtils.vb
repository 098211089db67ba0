Imports System.Data.SqlClient

''' <summary>
''' Module members are shared, so callers need no DBUtils instance.
''' </summary>
Public Module DBUtils

    Public Sub PrepareDBCommands()


    End Sub

End Module
