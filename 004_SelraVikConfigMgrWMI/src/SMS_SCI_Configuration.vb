''' <summary>
''' Class Instance for SMS_SCI_Configuration
''' </summary>
''' <remarks></remarks>
Public Class SMS_SCI_Configuration
    Inherits SMS_SiteControlItem

#Region "Properties"
    ''' <summary>
    ''' Gets or sets the ConfigurationName
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConfigurationName() As String

    ''' <summary>
    ''' Array of configuration properties
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Props() As SMS_EmbeddedProperty()

    ''' <summary>
    ''' Array of configuration property lists
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PropLists() As SMS_EmbeddedPropertyList()

#End Region 'Properties

End Class
