' Entity read through SCCM2012Entities, which maps it to the v_ApplicationAssignment table.
' AssignmentID is its key, and the other properties are plain columns.
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' SCCM 2012 ApplicationAssignment View
''' </summary>
''' <remarks></remarks>
Public Class v_ApplicationAssignment

#Region "Initialization"
    Sub New()

                End Sub
#End Region

    ''' <summary>
    ''' Without Key, Entity Framework could not infer a key, because no property is named ID.
    ''' </summary>
    <Key()>
    Public Property AssignmentID As Integer

    Public Property Assignmentname As String
    Public Property Description As String
    Public Property CollectionID As String
    Public Property CollectionName As String
    Public Property ApplicationName As String
    Public Property AppModellID As Integer



End Class
