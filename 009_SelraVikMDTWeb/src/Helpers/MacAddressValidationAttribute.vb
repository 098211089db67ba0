Imports System.ComponentModel.DataAnnotations

Namespace Global.SelraVik.Web
    ''' <summary>
    ''' An empty value passes (the address is optional); any other text must be a MAC address the
    ''' MAC helpers accept (12 hex digits, bare, dotted, or separated by dashes or colons).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class MacAddressValidationAttribute
        Inherits ValidationAttribute

        Public Overrides Function IsValid(ByVal value As Object) As Boolean
            If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then Return True

            Dim MacAddress As String = value.ToString()
            Return New SelraVik.Utilities.Net.MAC().ConvertMAC(MacAddress)
        End Function
    End Class
End Namespace
