' One user name and locale ID within SMS_StateMigration.UserNames.
#Region "Imports"

Imports SelraVik.WMI

#End Region

Public Class SMS_StateMigrationUserNames

    Public Property LocaleID As Int32
    Public Property UserName As String

End Class
