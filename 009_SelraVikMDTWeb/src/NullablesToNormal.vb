' Two ValueInjecter loop injections whose type test lets same-named properties be copied between a
' nullable type and its underlying type, for example Integer? to Integer and back.
Imports Omu.ValueInjecter

Public Class NullablesToNormal
    Inherits LoopValueInjection
    Protected Overrides Function TypesMatch(ByVal sourceType As Type, ByVal targetType As Type) As Boolean
        Dim x As Type = Nullable.GetUnderlyingType(sourceType)
        ' A non-nullable source gives Nothing here, so only nullable-to-plain pairs match;
        ' NormalToNullables applies the same test in the other direction.
        If x Is Nothing Then Return False
        Return targetType = x
    End Function
End Class


Public Class NormalToNullables
    Inherits LoopValueInjection
    Protected Overrides Function TypesMatch(ByVal sourceType As Type, ByVal targetType As Type) As Boolean
        Dim x As Type = Nullable.GetUnderlyingType(targetType)
        If x Is Nothing Then Return False
        Return sourceType = x
    End Function
End Class
