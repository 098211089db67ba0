' Holds one site's name, location, description and hide flag, and joins them into a single display
' label.
Imports System.ComponentModel.DataAnnotations
Imports SelraVik.Web

Namespace Areas.Admin
    Public Class ADSiteDetailsModel

#Region "Properties"


        Public Property SiteName() As String

        Public Property Location() As String

        Public Property Description() As String
        Public Property Hide As Boolean

        Public ReadOnly Property DisplayName As String
            Get
                Dim result = SiteName
                ' Description takes priority over Location. With SiteName "A", Description "B" and
                ' Location "C" the label is "A - B". With only Location set it is "A - C", and
                ' with neither it is just "A".
                If Not String.IsNullOrEmpty(Description) Then
                    result = result & " - " & Description
                ElseIf Not String.IsNullOrEmpty(Location) Then
                    result = result & " - " & Location
                End If

                Return result
            End Get
        End Property
#End Region


    End Class
End Namespace
