Imports System.ComponentModel.DataAnnotations

Namespace Global.SelraVik.Web
    ''' <summary>
    ''' Valid when at least one of the named properties of the validated object holds a value
    ''' (a non-empty text, or anything else that is not Nothing).
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public Class MinOneOfManyAttribute
        Inherits ValidationAttribute

        Private ReadOnly _PropertyNames As String()

        Public Sub New(ByVal PropertyNames As String())
            _PropertyNames = PropertyNames
        End Sub

        Protected Overrides Function IsValid(ByVal value As Object, ByVal validationContext As ValidationContext) As ValidationResult
            Dim Instance As Object = validationContext.ObjectInstance

            For Each PropertyName As String In _PropertyNames
                Dim Value1 As Object = Instance.GetType().GetProperty(PropertyName).GetValue(Instance, Nothing)
                If Value1 IsNot Nothing AndAlso Not String.IsNullOrEmpty(Value1.ToString()) Then
                    Return ValidationResult.Success
                End If
            Next

            Return New ValidationResult(FormatErrorMessage(validationContext.DisplayName), _PropertyNames)
        End Function
    End Class
End Namespace
