' Holds one collection record as plain properties: integer identifiers and counters, text fields
' and several timestamps, with no key attributes or logic.
Imports SelraVik.ConfigMgr.WMI
Namespace Global.SelraVik.ConfigMgr.DB
Public Class Collection
    Public Property CollectionID As Integer

    Public Property SiteID As String

    Public Property Flags As Integer

    ''' <summary>
    ''' Unassigned Date properties keep the structure's default of January 1 of year 1, so an unset
    ''' time looks the same as that value.
    ''' </summary>
    Public Property BeginDate As Date

    Public Property LastChangeTime As Date

    Public Property LastRefreshTime As Date

    Public Property LastMemberChangeTime As Date

    Public Property ResultTableName As String

    Public Property CurrentStatus As Integer

    Public Property CurrentStatusTime As Date

    Public Property CollectionComment As String

    Public Property Schedule As String

    Public Property ChangeCount As Integer

    Public Property LastResync As Date

    Public Property EvaluationStartTime As Date

    Public Property SourceLocaleID As Integer
End Class
End Namespace
