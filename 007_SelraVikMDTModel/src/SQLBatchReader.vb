Imports System.IO
Imports System.Text

''' <summary>
''' Splits a T-SQL script into the batches between its GO lines.
''' </summary>
Public Class SQLBatchReader
    ''' <summary>
    ''' Owned by the caller; ReadAll does not close it.
    ''' </summary>
    Private ReadOnly reader As TextReader

    Public Sub New(ByVal Reader As TextReader)
        Me.reader = Reader
    End Sub

    Public Function ReadAll() As List(Of String)
        Dim Batches As New List(Of String)
        Dim Batch As New StringBuilder
        Dim Line As String = reader.ReadLine()

        Do While Line IsNot Nothing
            ' A batch ends only at a line holding GO alone, in any case, with surrounding
            ' whitespace ignored.
            If String.Equals(Line.Trim(), "GO", StringComparison.OrdinalIgnoreCase) Then
                If Batch.ToString().Trim() <> "" Then Batches.Add(Batch.ToString())
                Batch.Clear()
            Else
                Batch.AppendLine(Line)
            End If
            Line = reader.ReadLine()
        Loop
        ' Keeps the text after the last GO; batches that hold only whitespace, such as the one
        ' between two GO lines, are dropped here and above.
        If Batch.ToString().Trim() <> "" Then Batches.Add(Batch.ToString())

        Return Batches
    End Function
End Class
