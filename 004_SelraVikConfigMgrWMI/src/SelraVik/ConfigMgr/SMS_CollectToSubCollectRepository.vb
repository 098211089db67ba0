Imports SelraVik.ConfigMgr.WMI
Namespace Global.SelraVik.ConfigMgr


    ''' <summary>
    ''' Creates parent-to-subcollection links; both ends are plain collection ID strings.
    ''' </summary>
    Public Class SMS_CollectToSubCollectRepository
        Inherits SMS_BaseRepository(Of WMI.SMS_CollectToSubCollect)

        Sub New(connectionManager As WMI.ConnectionManager)
            MyBase.New(connectionManager)
            _SearchProperties = "parentCollectionID,subCollectionID".Split(","c)
        End Sub

        ''' <summary>
        '''   The SMS_CollectToSubCollect method creates a new instance of the subcollection relation.
        ''' </summary>
        ''' <param name="CollectionID">
        '''   The CollectionID property must contain a Labeled Unicode String that specifies the SubcollectionID of the subcollection.
        '''   An SMS Provider shall be capable of representing a SubcollectionID property as a zero‐terminated Unicode string of up to 8 
        '''   Unicode characters. The string shall contain a numeric identifier; it shall be represented in a Standard Decimal Format. 
        '''   A SubcollectionID property string may contain leading zeroes. The SubcollectionID property string shall not contain any leading 
        '''   or trailing white‐space characters.
        ''' </param>
        ''' <param name="ParentCollectionID">
        '''   The ParentCollectionID property must contain a Labeled Unicode String that specifies the CollectionID of the direct parent of
        '''   the subcollection. An SMS Provider shall be capable of representing a CollectionID property as a zero‐terminated Unicode string of
        '''   up to 8 Unicode characters. The string shall contain a numeric identifier. It shall be represented in a Standard Decimal Format. 
        '''   A CollectionID property string may contain leading zeroes. The CollectionID property string shall not contain any leading 
        '''   or trailing white‐space characters.
        '''   (LSB - Position 1). 
        ''' </param>
        ''' <remarks>
        '''   If the new subcollection does not have a cycle, then the Provider will perform the following steps to create a new instance of
        '''   SMS_CollectToSubCollect:
        '''   (1) Instantiate a new instance of the SMS_CollectToSubCollect class. Initialize the ParentCollectionID and SubCollectionID
        '''   properties of the instance.
        '''   (2) Save the instance to the data store of the Provider.
        '''   (3) Invoke the RequestRefresh method of all instances of Collection whose CollectionID property matches the ParentCollectionID
        '''   property of the new instance of SMS_CollectToSubCollect else mark the appropriate collection to be refreshed on the SMS Site Server.
        ''' 
        '''   If all of the steps are successful, return a value of 0.
        '''   If the attempt to create instances of SMS_CollectToSubCollect results in a cycle, then do not create the instances.
        '''   Instead, return a value of 9.
        ''' </remarks>
        Public Function Create(CollectionID As String, Optional ParentCollectionID As String = "COLLROOT") As WMI.SMS_CollectToSubCollect 

            _Logger.Debug("Called method Create of Class {0} with CollectionID = {1} and ParentCollectionID = {2}.", _ClassName, CollectionID, ParentCollectionID)

            ' Only the subcollection ID is checked here; omitting the parent links the new
            ' relation under COLLROOT.
            If String.IsNullOrEmpty(CollectionID) Then
                _Logger.Error("No CollectionID supplied. Skipping further processing.")
                Throw New ArgumentNullException("CollectionID")
            End If

            Try
                _Logger.Debug("Getting new {0} object.", _ClassName)

                Dim NewInstance As Management.ManagementObject = _ConnectionManager.CreateInstance(_ClassName)

                ' If no instance could be created, the error is logged and the function ends
                ' without a Return, so the caller receives Nothing rather than an exception.
                If Not IsNothing(NewInstance) Then

                    NewInstance.Item("parentCollectionID") = ParentCollectionID
                    NewInstance.Item("subCollectionID") = CollectionID

                    'Save the new instance
                    NewInstance.Put()

                    ' Conversion runs only after Put succeeded; a failing Put skips it and lands
                    ' in the catch below.
                    Return ConvertFromWMI(NewInstance)
                Else
                    _Logger.Error("Unable to get new {0} object.", _ClassName)
                End If
            Catch ex As Exception
                ' Failures are logged at debug level only and rethrown, so this method never
                ' returns a status object the way the other repositories do.
                _Logger.DebugException("Exception on Create SMS_CollectToSubCollect: " & ex.Message, ex)
                Throw
            End Try
        End Function

    End Class
End Namespace
