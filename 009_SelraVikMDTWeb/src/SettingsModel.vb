' Bundles a settings Hashtable with a Group and an AccessLevelSet.
Imports SelraVik.MDT.Model

Public Class SettingsModel

    Public Property Settings As Hashtable
    Public Property Group As Group
    Public Property AccessLevelSet As AccessLevelSet

End Class
