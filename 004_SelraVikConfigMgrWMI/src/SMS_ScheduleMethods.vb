' Empty class inheriting SMS_BaseClass, with no members of its own.
Imports SelraVik.WMI

Public Class SMS_ScheduleMethods
    Inherits SMS_BaseClass


End Class
