Imports SelraVik.WMI

''' <summary>
''' Repository for handling SMS_DistributionPoint entities
''' </summary>
''' <remarks></remarks>
Public Class SMS_DistributionPointRepository
    Inherits SMS_BaseRepository(Of SMS_DistributionPoint)

    Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)
        _SearchProperties = "PackageID,SiteCode,SiteName,ServerNALPath,SourceSite".Split(","c)
    End Sub

    ''' <summary>
    '''   Escapes a value for use inside a quoted WQL string literal.
    ''' </summary>
    Private Shared Function EscapeWql(Value As String) As String
        ' Nothing passes through as Nothing, which String.Format renders as an empty string
        ' between the quotes.
        If Value Is Nothing Then Return Nothing
        ' Backslashes must be doubled before quotes are escaped; the other order would double
        ' the backslash just added for the quote. Example: a'b\c becomes a\'b\\c.
        Return Value.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' Looks up the distribution point entry for one package on one server at one site; each
    ''' empty argument throws ArgumentNullException before any query runs.
    ''' </summary>
    Public Overloads Function [Get](ServerNALPath As String, SiteCode As String, PackageID As String) As SMS_DistributionPoint
        _Logger.Debug("Called Get for Class {0} with ServerNALPath {1}, SiteCode {2} and PackageID {3}.", _ClassName, ServerNALPath, SiteCode, PackageID)

        If String.IsNullOrEmpty(ServerNALPath) Then
            _Logger.Error("No ServerNALPath supplied")
            Throw New ArgumentNullException("ServerNALPath")
        End If

        If String.IsNullOrEmpty(SiteCode) Then
            _Logger.Error("No SiteCode supplied")
            Throw New ArgumentNullException("SiteCode")
        End If

        If String.IsNullOrEmpty(PackageID) Then
            _Logger.Error("No PackageID supplied")
            Throw New ArgumentNullException("PackageID")
        End If

        Try
            Dim Query As String = "(PackageID = '{0}') AND (ServerNALPath = '{1}') AND (SiteCode = '{2}')"
            Query = String.Format(Query, EscapeWql(PackageID), EscapeWql(ServerNALPath), EscapeWql(SiteCode))
            ' All three conditions must match; only the first result is used, and any
            ' exception from the lookup is logged and rethrown.
            Dim Result As SMS_DistributionPoint = Find(Query).First

            Return Result

        Catch ex As Exception
            _Logger.DebugException("Exception on GetInstance: " & ex.Message, ex)
            Throw
        End Try
    End Function

    ''' <summary>
    '''   The AddDistributionPoint method adds a new distribution point server to 
    '''   the set of distribution points for a specified distribution share package.
    ''' </summary>
    ''' <param name="DistributionPoint">
    '''   This parameter must specify the servername of the site system to be 
    '''   added as a distribution point server for the software.
    ''' </param>
    ''' <param name="PackageID">
    '''   This parameter must specify the unique identifier of the distribution 
    '''   share package whose distribution point server set is to be updated.
    ''' </param>
    ''' <returns>
    '''  The ReturnValue property of the output parameters returns one of the following values:
    '''  0 – The operation completed successfully.
    '''  9 (0x9) – The package is already on the distribution point.
    '''  2147749889 (0x80004001) – The package does not exist.
    '''  2147749890 (0x80004002) – The server name does not exist.
    '''  2147749891 (0x80004003) – The server is not a site server.
    '''  2147749892 (0x80004004) – The server resides at a remote site.
    ''' </returns>
    ''' <remarks>
    '''  If the package already exists on the distribution point, then
    '''    (1) Return a value of 9 and return without further processing.
    '''    (2) If the package does not exist, Return a value of 2147749889 and return without 
    '''    further processing. If the server name does not exist in the 
    '''    database, Return a value of 2147749890 and return without further processing.
    '''    (3) If the server is not a site server, Return a value of 2147749891 and return 
    '''    without further processing.
    '''    (4) If the server has no active site server installed or the remote site server does 
    '''    not have the distribution point role configured, Return a value of 2147749892 and 
    '''    return without further processing.
    '''    (5) Add the new distribution point to the list of distribution points for the distribution share package.
    ''' </remarks>
    Public Function Create(DistributionPoint As SMS_SystemResourceList, PackageID As String, Optional VerifyPackage As Boolean = False) As SMS_CreateDistributionPointResult

        'Default return value
        Dim Result As New SMS_CreateDistributionPointResult
        ' ReturnValue ends as either -1 or 0 in this method; a provider refusal raised as a
        ' ManagementException is reported through SMS_ExtendedStatus with -1 left in place.
        Result.ReturnValue = -1

        ' Both arguments are checked before anything is logged or sent, so null input throws
        ' rather than returning -1.
        If IsNothing(DistributionPoint) Then
            _Logger.Error("No DistributionPoint supplied.")
            Throw New ArgumentNullException("DistributionPoint")
        End If
        If String.IsNullOrEmpty(PackageID) Then
            _Logger.Error("No PackageID supplied.")
            Throw New ArgumentNullException("PackageID")
        End If

        _Logger.Debug("Called Create for DistributionPoint {0} (NALPath {1}) and PackageID {2}.", DistributionPoint.ServerName, DistributionPoint.NALPath, PackageID)

        Try
            'Check if Package exists
            If VerifyPackage Then
                _Logger.Debug("Verify that Package {0} exists.", PackageID)

                ' The package lookup runs only when VerifyPackage is set; if it yields
                ' Nothing, -1 is returned with no extended status and nothing is created.
                Dim Package As Management.ManagementBaseObject = GetInstance("SMS_Package", String.Format("PackageID='{0}'", PackageID))
                If IsNothing(Package) Then
                    _Logger.Error("Unable to get Package. Skipping further processing.")
                    Return Result
                End If
            End If

            'Create new DistributionPoint
            _Logger.Debug("Creating new instance of SMS_DistributionPoint.")
            Dim newObject As Management.ManagementObject = CreateInstance()

            _Logger.Debug("Setting property SiteCode to {0}.", DistributionPoint.SiteCode)
            ' The new entry is keyed by the site code and NAL path of the distribution point
            ' plus the package ID; the server name is used only in the log.
            newObject("SiteCode") = DistributionPoint.SiteCode

            _Logger.Debug("Setting property ServerNALPath to {0}.", DistributionPoint.NALPath)
            newObject("ServerNALPath") = DistributionPoint.NALPath

            _Logger.Debug("Setting property PackageID to {0}.", PackageID)
            newObject("PackageID") = PackageID

            _Logger.Debug("Saving new instance.")
            newObject.Put()
            ' Reloads the stored instance after Put so the converted result reflects what was
            ' saved, not just the three properties set here.
            newObject.Get()

            Dim Obj As Object = UtilityClass.ConvertFromWMI(newObject, GetType(SMS_DistributionPoint))
            Result.SMS_DistributionPoint = Obj
            ' 0 is set only after both the save and the reload succeeded.
            Result.ReturnValue = 0

        Catch ex As Management.ManagementException
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))
            _Logger.Error("Error on Create: {0}", Result.SMS_ExtendedStatus.Description)

        Catch ex As Exception
            _Logger.ErrorException("Exception on Create: " & ex.Message, ex)
            Throw
        End Try

        Return Result
    End Function

    ''' <summary>
    '''   The DeleteDistributionPoint method queries against an SMS Provider and 
    '''   deletes the specified distributionPoints server name from the set of 
    '''   distribution points for the specified distribution share package.
    ''' </summary>
    ''' <param name="DistributionPoint">
    '''   This parameter must specify the servername of the site system to be deleted 
    '''   from the set of distribution points for the software.
    ''' </param>
    ''' <param name="PackageID">
    '''   This parameter must specify the unique identifier of the distribution share 
    '''   package whose distribution point server set is to be updated.
    ''' </param>
    ''' <returns>
    '''   The ReturnValue property of the output parameters returns one of the following values:
    '''   0 – The operation completed successfully.
    '''   9 (0x9) – The distribution point is currently used by other packages.
    '''   2147749889 (0x80004001) – The package does not exist.
    '''   2147749890 (0x80004002) – The server was not a distribution point for the specified package.
    ''' </returns>
    ''' <remarks>
    '''   If the distribution point server name does not exist in the database, return a value of 
    '''   2147749890 and return without further processing.
    '''   If the package being passed in does not exist, return a value of 2147749889 and return.
    '''   If this method is called with the name and not the network path of the server, search the instances 
    '''   of SMS_DistributionPoint to find a match of the name to the servername in the NALPath property. 
    '''   If the package is a custom‐derived class of SMS_Package, the provider shall not delete it and the 
    '''   return value shall be 9. If the server has no active site server installed or the remote site server does 
    '''   not have the distribution point role configured, return a value of 2147749892 and return without 
    '''   further processing. Remove the specified server from the list of distribution points for the package. If completed, return 0.
    ''' </remarks>
    Public Function Delete(DistributionPoint As SMS_SystemResourceList, PackageID As String) As SMS_BaseResult

        Dim Result As New SMS_BaseResult
        ' -1 remains when no matching entry exists, so callers can tell "nothing to delete"
        ' from success without an exception.
        Result.ReturnValue = -1

        If IsNothing(DistributionPoint) Then
            _Logger.Error("No DistributionPoint supplied.")
            Throw New ArgumentNullException("DistributionPoint")
        End If

        If String.IsNullOrEmpty(PackageID) Then
            _Logger.Error("No PackageID supplied.")
            Throw New ArgumentNullException("PackageID")
        End If

        _Logger.Debug("Called Delete for DistributionPoint {0} (NALPath {1}) and PackageID {2}.", DistributionPoint.ServerName, DistributionPoint.NALPath, PackageID)

        Try
            ' Matches on NAL path, site code and package together; every match is deleted, not
            ' just the first.
            Dim Query As String = "SELECT * FROM SMS_DistributionPoint WHERE ServerNALPath='{0}' AND SiteCode='{1}' AND PackageID='{2}'"
            Query = String.Format(Query, EscapeWql(DistributionPoint.NALPath), EscapeWql(DistributionPoint.SiteCode), EscapeWql(PackageID))

            Using MOC As Management.ManagementObjectCollection = _ConnectionManager.ExecuteQuery(Query)

            Dim Found As Boolean = False
            For Each DP As Management.ManagementObject In MOC
                Using DP
                _Logger.Debug("Deleting DistributionPoint {0} from Package {1}.", DP.Properties("ServerNALPath").Value, PackageID)
                ' Deletes happen one at a time; if a later one fails, earlier deletions stay
                ' done and the result still reports -1 with the provider's status.
                DP.Delete()
                Found = True
                End Using
            Next

            If Found Then
                Result.ReturnValue = 0
            Else
                _Logger.Debug("No DistributionPoint found. Skipping further processing")
            End If
            End Using

        Catch ex As Management.ManagementException
            ' A ManagementException is logged at debug level and turned into
            ' SMS_ExtendedStatus; it is not rethrown.
            _Logger.DebugException("ManagementException on Delete: " & ex.ErrorInformation.Properties("Description").Value, ex)
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))

        Catch ex As Exception
            _Logger.DebugException("Exception on Delete: " & ex.Message, ex)
            Throw
        End Try

        Return Result

    End Function

    ''' <summary>
    '''   The DeleteDistributionPoint method queries against an SMS Provider and 
    '''   deletes the specified distributionPoints server name from the set of 
    '''   distribution points for all distribution share packages.
    ''' </summary>
    ''' <param name="DistributionPoint">
    '''   This parameter must specify the servername of the site system to be deleted 
    '''   from the set of distribution points for the software.
    ''' </param>
    ''' <returns>
    '''   The ReturnValue property of the output parameters returns one of the following values:
    '''   0 – The operation completed successfully.
    '''   9 (0x9) – The distribution point is currently used by other packages.
    ''' </returns>
    ''' <remarks>
    '''   If the distribution point server name does not exist in the database, return a value of 
    '''   2147749890 and return without further processing.
    '''   If this method is called with the name and not the network path of the server, search the instances 
    '''   of SMS_DistributionPoint to find a match of the name to the servername in the NALPath property. 
    '''   If the package is a custom‐derived class of SMS_Package, the provider shall not delete it and the 
    '''   return value shall be 9. If the server has no active site server installed or the remote site server does 
    '''   not have the distribution point role configured, return a value of 2147749892 and return without 
    '''   further processing. Remove the specified server from the list of distribution points for the package. If completed, return 0.
    ''' </remarks>
    Public Function Delete(DistributionPoint As SMS_SystemResourceList) As SMS_BaseResult

        Dim Result As New SMS_BaseResult
        ' -1 is returned only when the query or a delete raises a ManagementException.
        Result.ReturnValue = -1

        If IsNothing(DistributionPoint) Then
            _Logger.Error("No DistributionPoint supplied.")
            Throw New ArgumentNullException("DistributionPoint")
        End If

        _Logger.Debug("Called Delete for Distribution Point {0}.", DistributionPoint.NALPath)

        Try
            ' Filters on the NAL path alone, so the server is removed from every package entry
            ' regardless of package or site code.
            Dim Query As String = "SELECT * FROM SMS_DistributionPoint WHERE ServerNALPath='{0}'"
            Query = String.Format(Query, EscapeWql(DistributionPoint.NALPath))

            Using MOC As Management.ManagementObjectCollection = _ConnectionManager.ExecuteQuery(Query)
            Dim Count As Integer

            For Each DP As Management.ManagementObject In MOC
                Using DP
                _Logger.Debug("Deleting DistributionPoint {0} from Package {1}.", DP.Properties("ServerNALPath").Value, DP.Properties("PackageID").Value)
                DP.Delete()
                Count += 1
                End Using
            Next

            _Logger.Debug("Deleted DistributionPoints from {0} Packages.", Count)
            ' 0 is returned even when nothing matched; Count counts deleted entries, one per
            ' matching row.
            Result.ReturnValue = 0
            End Using

        Catch ex As Management.ManagementException
            _Logger.DebugException("ManagementException on Delete: " & ex.ErrorInformation.Properties("Description").Value, ex)
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))

        Catch ex As Exception
            _Logger.DebugException("Exception on Delete: " & ex.Message, ex)
            Throw
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Removes every distribution point entry for one package. An empty or missing package ID
    ''' throws; a package with no entries still yields 0.
    ''' </summary>
    Public Function DeleteAll(PackageID As String) As SMS_BaseResult

        Dim Result As New SMS_BaseResult
        Result.ReturnValue = -1

        If String.IsNullOrEmpty(PackageID) Then
            _Logger.Error("No PackageID supplied.")
            Throw New ArgumentNullException("PackageID")
        End If

        _Logger.Debug("Called DeleteAll for PackageID {0}.", PackageID)

        Try
            Dim Query As String = "SELECT * FROM SMS_DistributionPoint WHERE PackageID='{0}'"
            Query = String.Format(Query, EscapeWql(PackageID))

            Using MOC As Management.ManagementObjectCollection = _ConnectionManager.ExecuteQuery(Query)
            Dim Count As Integer

            ' As in the other deletes, entries removed before a failing one stay removed.
            For Each DP As Management.ManagementObject In MOC
                _Logger.Debug("Deleting DistributionPoint {0} from Package {1}.", DP.Properties("ServerNALPath").Value, PackageID)
                DP.Delete()
                Count += 1
            Next

            _Logger.Debug("Deleted {0} DistributionPoints from Package {1}.", Count, PackageID)
            Result.ReturnValue = 0
            End Using

        Catch ex As Management.ManagementException
            _Logger.DebugException("ManagementException on Delete: " & ex.ErrorInformation.Properties("Description").Value, ex)
            Result.SMS_ExtendedStatus = UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus))

        Catch ex As Exception
            _Logger.DebugException("Exception on Delete: " & ex.Message, ex)
            Throw
        End Try

        Return Result

    End Function

End Class
