''' <summary>
''' The base class for all configmgr association classes.
''' </summary>
Public MustInherit Class SMS_BaseAssociation
End Class
