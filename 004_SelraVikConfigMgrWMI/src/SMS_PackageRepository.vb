' Manages SMS_Package objects through the shared base repository. It offers a query for packages
' with no advertisement or task-sequence reference, creation of new packages, and per-package WMI
' method calls for change notification, distribution points, source refresh, source site and
' unlocking. The five per-package methods share one pattern. They check their arguments before the
' Try, so ArgumentNullException reaches the caller unlogged by the catch blocks. They start from a
' result with ReturnValue -1, call ExecuteMethod with the PackageID and a parameter dictionary or
' Nothing, and replace the result with the converted output. A ManagementException is absorbed
' into SMS_ExtendedStatus on the default result, while other exceptions are logged and rethrown.
Imports SelraVik.WMI

Public Class SMS_PackageRepository
    Inherits SMS_BaseRepository(Of SMS_Package)

    Public Sub New(ConnectionManager As ConnectionManager)
        MyBase.New(ConnectionManager)

        ' Splitting the comma-separated string yields a three-element array: Description, Name and
        ' Manufacturer.
        _SearchProperties = "Description,Name,Manufacturer".Split(",")
        _Identifier = "PackageID"
    End Sub

    ''' <summary>
    ''' Gets all Packages that are not used.
    ''' </summary>
    ''' <returns>List of unused packages </returns>
    Public Function GetUnusedPackages() As IEnumerable(Of SMS_Package)

        ' The query keeps only packages whose PackageID appears in no SMS_Advertisement row and as
        ' no ReferencePackageID in SMS_TaskSequenceReferencesInfo, limited to PackageType 0 and
        ' sorted by Name. Each fragment ends with a space so the concatenated clauses stay
        ' separated. "Unused" here means nothing more than passing these two subqueries.
        Dim query As String = "SELECT * FROM SMS_Package WHERE "
        query += "PackageID NOT IN (SELECT PackageID FROM SMS_Advertisement) AND "
        query += "PackageID NOT IN (SELECT ReferencePackageID FROM SMS_TaskSequenceReferencesInfo) AND "
        query += "PackageType = 0 "
        query += "ORDER BY Name"

        ' No caller input enters this query, so it needs no quoting or escaping.
        Return Me.ExecuteQuery(query)
    End Function

    ''' <summary>
    ''' Creates a new Package instance
    ''' </summary>
    ''' <param name="Package">SMS_Package object containing the new values for the new Package</param>
    ''' <returns>SMS_CreatePackageResult result</returns>
    Public Function Create(Package As SMS_Package) As SMS_CreatePackageResult

        ' ReturnValue becomes 0 only after Put, Get and the mapping back all succeed. A
        ' ManagementException anywhere in the Try leaves -1 together with the extended status.
        Dim result As New SMS_CreatePackageResult With {.ReturnValue = -1}

        With result
            ' This is set before the null check so the result still refers to the supplied package
            ' when the Try fails. On success it is replaced by the object read back after Get.
            .SMS_Package = Package

            If IsNothing(Package) Then
                _Logger.Error("No Package supplied")
                Throw New ArgumentNullException("Package")
            End If

            Try
                ' A new instance of the class named by _ClassName is created here; Put below is
                ' the call that writes it.
                Dim instance As Management.ManagementObject = _ConnectionManager.CreateInstance(_ClassName)

                'Clear Package Id to prevent error when an object from another Site is used
                Package.PackageID = ""

                _Logger.Debug("Mapping supplied properties to new instance.")
                ' ConvertToWMI maps the package's properties onto the instance, so the cleared
                ' PackageID is what Put sends.
                ConvertToWMI(Package, instance)

                _Logger.Debug("Save Package.")
                ' Put must come before Get. Get reloads the instance, which is how the PackageID
                ' filled in on save becomes visible before ConvertFromWMI maps it back.
                instance.Put()

                _Logger.Debug("Refresh object to get new PackageID.")
                instance.Get()
                .SMS_Package = ConvertFromWMI(instance)
                .ReturnValue = 0
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on Create: {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on Create: " & ex.Message, ex)
                Throw
            End Try
        End With
        Return result

    End Function

    ''' <summary>
    ''' Adds a change notification
    ''' </summary>
    ''' <param name="PackageID">Package ID</param>
    ''' <returns>SMS_BaseResult result</returns>
    Public Function AddChangeNotification(PackageID As String) As SMS_BaseResult
        _Logger.Debug("Called AddChangeNotification for Package {0}.", PackageID)

        Dim result As New SMS_BaseResult With {.ReturnValue = -1}

        With result

            If String.IsNullOrEmpty(PackageID) Then
                _Logger.Error("No PackageID supplied.")
                Throw New ArgumentNullException("PackageID")
            End If

            Try
                ' No input parameters are supplied; the package is selected only by PackageID.
                Dim outParams As Management.ManagementBaseObject = ExecuteMethod(PackageID, "AddChangeNotification", Nothing)
                result = CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_BaseResult)), SMS_BaseResult)
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on AddChangeNotification: {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on AddChangeNotification: " & ex.Message, ex)
                Throw
            End Try
        End With
        Return result
    End Function

    ''' <summary>
    ''' Adds the given list of Distribution Points
    ''' </summary>
    ''' <param name="PackageID">Package ID</param>
    ''' <param name="DistributionPoints">Array of SMS_SystemResourceList objects representing the Distribution Points to add</param>
    ''' <returns>SMS_BaseResult result</returns>
    Public Function AddDistributionPoints(PackageID As String, DistributionPoints() As SMS_SystemResourceList) As SMS_BaseResult

        Dim result As New SMS_BaseResult With {.ReturnValue = -1}

        With result

            If String.IsNullOrEmpty(PackageID) Then
                _Logger.Error("No PackageID supplied.")
                Throw New ArgumentNullException("PackageID")
            End If

            ' Only a Nothing array is rejected. An empty array passes and leads to a call with two
            ' empty arrays.
            If IsNothing(DistributionPoints) Then
                _Logger.Error("No DistributionPoints supplied.")
                Throw New ArgumentNullException("DistributionPoints")
            End If

            ' This count covers every supplied entry before role filtering, whereas the success
            ' message below reports only the entries actually sent.
            _Logger.Debug("Called AddDistributionPoints for Package {0} with {1} Distribution Points.", PackageID, DistributionPoints.Count)

            Try

                ' The two lists are filled in step, so index i in both arrays describes the same
                ' input entry.
                Dim siteCodes As New ArrayList()
                Dim nalPaths As New ArrayList()

                For Each dp As SMS_SystemResourceList In DistributionPoints
                    ' Entries whose RoleName is not exactly "SMS Distribution Point" are left out
                    ' with a debug message, so three entries including one other role send arrays
                    ' of length two. A Nothing element raises a NullReferenceException here, which
                    ' the general catch logs and rethrows.
                    If dp.RoleName = "SMS Distribution Point" Then
                        siteCodes.Add(dp.SiteCode)
                        nalPaths.Add(dp.NALPath)
                        _Logger.Trace("Adding {0} {1} for SiteCode {2} to method parameters.", dp.RoleName, dp.SiteCode, dp.NALPath)
                    Else
                        _Logger.Debug("Method can only be executed for Distribution Points. Skipping current entry of {0}.", dp.RoleName)
                    End If
                Next

                Dim params As New Dictionary(Of String, Object)
                ' ToArray turns each ArrayList into an Object array, which is the form passed as
                ' the SiteCode and NALPath parameter values.
                params.Add("SiteCode", siteCodes.ToArray)
                params.Add("NALPath", nalPaths.ToArray)

                Dim outParams As Management.ManagementBaseObject = ExecuteMethod(PackageID, "AddDistributionPoints", params)
                result = CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_BaseResult)), SMS_BaseResult)

                ' Success is judged only by ReturnValue 0; any other value is returned without a
                ' log entry.
                If result.ReturnValue = 0 Then
                    _Logger.Debug("Added {0} Distribution Points to Package {1}.", nalPaths.Count, PackageID)
                End If
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on AddDistributionPoints: {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on AddDistributionPoints: " & ex.Message, ex)
                Throw
            End Try
        End With
        Return result
    End Function

    ''' <summary>
    ''' Refresh Package source
    ''' </summary>
    ''' <param name="PackageID">Package ID</param>
    ''' <returns>SMS_BaseResult result</returns>
    Public Function RefreshPkgSource(PackageID As String)
        _Logger.Debug("Called RefreshPkgSource for Package {0}.", PackageID)

        Dim result As New SMS_BaseResult With {.ReturnValue = -1}

        With result

            If String.IsNullOrEmpty(PackageID) Then
                _Logger.Error("No PackageID supplied.")
                Throw New ArgumentNullException("PackageID")
            End If

            Try
                Dim outParams As Management.ManagementBaseObject = ExecuteMethod(PackageID, "RefreshPkgSource", Nothing)
                result = CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_BaseResult)), SMS_BaseResult)
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on RefreshPkgSource: {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on RefreshPkgSource: " & ex.Message, ex)
                Throw
            End Try
        End With
        Return result
    End Function

    ''' <summary>
    ''' Changes source site of Package
    ''' </summary>
    ''' <param name="PackageID">Package ID</param>
    ''' <param name="SourceSite">Source Site</param>
    ''' <returns>SMS_BaseResult result</returns>
    Public Function SetSourceSite(PackageID As String, SourceSite As String) As SMS_BaseResult
        _Logger.Debug("Called SetSourceSite for Package {0}.", PackageID)

        Dim result As New SMS_BaseResult With {.ReturnValue = -1}

        With result

            If String.IsNullOrEmpty(PackageID) Then
                _Logger.Error("No PackageID supplied.")
                Throw New ArgumentNullException("PackageID")
            End If

            ' Both PackageID and SourceSite must be non-empty before anything is sent.
            If String.IsNullOrEmpty(SourceSite) Then
                _Logger.Error("No SourceSite supplied.")
                Throw New ArgumentNullException("SourceSite")
            End If

            Try
                Dim params As New Dictionary(Of String, Object)
                ' SourceSite is the only input parameter; the package itself is selected by
                ' PackageID.
                params.Add("SourceSite", SourceSite)
                Dim outParams As Management.ManagementBaseObject = ExecuteMethod(PackageID, "SetSourceSite", params)
                result = CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_BaseResult)), SMS_BaseResult)
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on SetSourceSite: {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on SetSourceSite: " & ex.Message, ex)
                Throw
            End Try
        End With
        Return result

    End Function

    ''' <summary>
    ''' Unlock Package
    ''' </summary>
    ''' <param name="PackageID">Package ID</param>
    ''' <returns>SMS_BaseResult result</returns>
    Public Function Unlock(PackageID As String)
        _Logger.Debug("Called Unlock for Package {0}.", PackageID)

        Dim result As New SMS_BaseResult With {.ReturnValue = -1}

        With result

            If String.IsNullOrEmpty(PackageID) Then
                _Logger.Error("No PackageID supplied.")
                Throw New ArgumentNullException("PackageID")
            End If

            Try
                Dim outParams As Management.ManagementBaseObject = ExecuteMethod(PackageID, "Unlock", Nothing)
                result = CType(UtilityClass.ConvertFromWMI(outParams, GetType(SMS_BaseResult)), SMS_BaseResult)
            Catch ex As Management.ManagementException
                .SMS_ExtendedStatus = CType(UtilityClass.ConvertFromWMI(ex.ErrorInformation, GetType(SMS_ExtendedStatus)), SMS_ExtendedStatus)
                _Logger.Error("Error on Unlock: {0}", .SMS_ExtendedStatus.Description)
            Catch ex As Exception
                _Logger.ErrorException("Exception on Unlock: " & ex.Message, ex)
                Throw
            End Try
        End With
        Return result
    End Function

End Class
