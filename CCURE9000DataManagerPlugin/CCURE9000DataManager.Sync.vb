Imports SoftwareHouse.CrossFire.Common.ObjectDefinitions
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.modGeneral
Imports SoftwareHouse.CrossFire.Common.Objects
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Data.SqlClient
Imports SoftwareHouse.NextGen.Common.DataTypes
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports SoftwareHouse.NextGen.Common.LogMessageFormats
Imports SoftwareHouse.NextGen.Common.SecurityObjectDefinitions
Imports SoftwareHouse.CrossFire.Common.Shared
Imports SoftwareHouse.NextGen.LogViewer

Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManagerPlugin.SQLImportDataManager

#Region "Data Types"

#End Region

#Region "Methods"
    ''' <summary>
    '''     updates the data in the tables in the DB
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <returns></returns>
    Private Function RunPartialUpdates(sender As Object, ByRef sErr As String, Optional bFullSync As Boolean = False,
                                       Optional ByRef reflstGroups As List(Of BaseData) = Nothing) As Boolean
        Dim bRes As Boolean = True
        Dim lstGroups As List(Of BaseData) = Nothing
        Try
            'If we are processing by groups, we need to get our zones, readers and timezone and timezone intervals first. 
            'This Is the only way to make sure the log makes sense (all zone events... readers events..., etc)
            'So, anything related to enterprise objects will be done here before looping through groups.
            'Anything related groups will be done after the loop to protect FROM updating all of the groups data Each time it loops.

            'Lets start with clearances/groups
            If bRes Then bRes =
                    UpdateGenericCCURETable(sender, GetType(Clearance), "groups", AddressOf MapGroupData, Nothing, Nothing,
                                            AddressOf RaiseGroupsUpdated, AddressOf RaiseGroupsRemoved, "", Nothing, Nothing,
                                            Nothing, lstGroups)

            'we will just update the zones
            If bRes Then bRes =
                    UpdateGenericCCURETable(sender, GetType(Area), "zones", AddressOf MapZoneData, Nothing, Nothing,
                                            AddressOf RaiseZonesUpdated, AddressOf RaiseZonesRemoved)

            'Update the Readers
            If bRes Then bRes =
                    UpdateGenericCCURETable(sender, GetType(Reader), "readers", AddressOf MapReaderData, Nothing, Nothing,
                                            AddressOf RaiseReadersUpdated, AddressOf RaiseReadersRemoved,
                                            If(Not String.IsNullOrWhiteSpace(m_sReaderFilter),
                                               "name LIKE '%" & m_sReaderFilter.Replace("'", "''") & "%'", ""))

            'update the doors in the DB (custom code), just putting this here so we have all the data to be able to build groups later (just a little more clear that way)
            If bRes Then bRes = UpdateDoorData(sender)

            'Update the Timezones
            If bRes Then bRes =
                    UpdateGenericCCURETable(sender, GetType(ScheduleItem), "timezones", AddressOf MapTimezoneData, Nothing,
                                            Nothing, AddressOf RaiseTimezonesUpdated, AddressOf RaiseTimezonesRemoved, "")

            'we will just update the timezone_intervals
            If bRes Then bRes =
                    UpdateGenericCCURETable(sender, GetType(TimeInterval), "timezone_intervals", Nothing,
                                            AddressOf MapTimezoneIntervalData, Nothing, AddressOf RaiseTimezoneIntervalsUpdated,
                                            AddressOf RaiseTimezoneIntervalsRemoved, "")

            'Update the Groups_Zones
            If bRes Then bRes =
                    UpdateGenericCCURETable(sender, GetType(ClearanceDoors), "groups_zones", Nothing, AddressOf MapGroupsZonesData,
                                            Nothing, AddressOf RaiseGroupsZonesUpdated, AddressOf RaiseGroupsZonesRemoved,
                                            "")

            'we will just update the groups_readers
            If m_bLoopThroughGroups Then
                ' lstGroups is whatever the clearances call at the start of this method left in
                ' it. It starts as Nothing, so this path depends on that call having filled it.
                If bRes Then bRes = UpdateGroupsReaders(sender, lstGroups)
            Else
                ' The reader filter matches anywhere in the name. Single quotes are doubled so the
                ' value stays inside the SQL literal, e.g. O'Brien becomes O''Brien.
                If bRes Then bRes = UpdateGenericCCURETable(sender, GetType(ClearanceDoors), "groups_readers", Nothing, Nothing, AddressOf MapGroupsReadersData,
                                    AddressOf RaiseGroupsReadersUpdated, AddressOf RaiseGroupsReadersRemoved, If(Not String.IsNullOrWhiteSpace(m_sReaderFilter), "readers.name LIKE '%" & m_sReaderFilter.Replace("'", "''") & "%'", ""))
            End If

            'Run the SQL Import Before Loop, if we enable the SQL Import
            If m_bEnableSQLImport Then
                'if the import ID is 0 or less  - don't run an import, that way we can keep settings on and off just be switching values, 
                'instead of uninstalling it, will be cleaner in the future if this ends up in a product
                If bFullSync And m_iFullSyncImport > 0 Then
                    ' The import runs whether or not the earlier steps succeeded; an earlier
                    ' failure still fails the sync.
                    bRes = RunImportByID(sender, m_iFullSyncImport, False) And bRes
                ElseIf Not bFullSync And m_iPartialSyncImport > 0 Then
                    bRes = RunImportByID(sender, m_iPartialSyncImport, True) And bRes
                End If
            End If

            ' Only a full sync hands the group list back. A partial sync leaves the caller's
            ' reference untouched.
            If bFullSync Then reflstGroups = lstGroups

        Catch exThread As OperationCanceledException
            ' Cancellation is rethrown so it is not reported as an ordinary failure in sErr.
            Throw
        Catch ex As Exception
            bRes = False
            ' The error text is returned through sErr because the result itself is only a Boolean.
            sErr = GetExceptionText(ex, 25)
        End Try

        Return bRes
    End Function


    ''' <summary>
    '''     Updates all of the tables in the DB with a full sync
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <returns></returns>
    Public Overrides Function UpdateTables(sender As Object) As Boolean
        RaiseLoggedEvent(sender, "Full Table Update Begin:  " & Now.ToLongTimeString, Logging.LOG_TYPE.RESULTS)
        Dim bRes As Boolean = True

        Dim sError As String = ""

        Try

            ' Every later step is gated on bRes, so a failed status check skips the whole sync and
            ' logs the error.
            bRes = GetStatus(sender, sError)
            If Not bRes Then RaiseLoggedEvent(sender, "Error Connecting " & sError, Logging.LOG_TYPE.ERR)

            'Start Off with the UDFs
            If bRes Then bRes = UpdateUDFsCCure(sender)

            'Update People Type if Setting #441 is checked ("Import People Type as Company")
            If m_bUsePersonnelTypeForCompany Then
                If bRes Then _
                    bRes = UpdateGenericCCURETable(sender, GetType(PersonnelType), "companies", AddressOf MapCompanyData,
                                                   Nothing, Nothing, AddressOf RaiseCompaniesUpdated,
                                                   AddressOf RaiseCompaniesRemoved, "")
            End If

            Dim lstPhotos As List(Of BaseData) = Nothing
            Dim lstPhotoAssignments As List(Of BaseData) = Nothing
            'Update Users
            Dim lstUsers As New List(Of BaseData)
            ' lstPhotos and lstPhotoAssignments come from this step and are handed to the badges
            ' call below, so users must be synced before badges.
            If bRes Then bRes = UpdateUsersAndPictures(sender, lstUsers, lstPhotos, lstPhotoAssignments)

            'Update Credentials
            Dim lstBadges As New List(Of BaseData)
            If bRes Then _
                bRes = _
                    UpdateGenericCCURETable(sender, GetType(Credential), "badges", Nothing, AddressOf MapBadgeData, Nothing,
                                            Nothing, AddressOf RaiseBadgesRemoved, "", Nothing, lstPhotos, lstPhotoAssignments,
                                            lstBadges)

            'As a fail safe for BC-2920, have to disable badges in his list. Need to add the disabled badges back in here, this is rare so should not be a performance issue
            Dim tblUsersByExternalID As New Hashtable
            RaiseLoggedEvent(sender, "Badge User Lookup Processing", Logging.LOG_TYPE.TRACE)
            ' If two users share an external_id, the later one in lstUsers wins the lookup.
            For Each user As UserData In lstUsers
                tblUsersByExternalID(user.external_id) = user
            Next
            RaiseLoggedEvent(sender, "Badge User Lookup Finished", Logging.LOG_TYPE.TRACE)

            RaiseLoggedEvent(sender, "Checking For User Disabled Badges", Logging.LOG_TYPE.TRACE)
            For Each badge As BadgeData In lstBadges
                Try
                    ' Hashtable.Item returns Nothing for a missing key. A badge whose
                    ' external_data matches no user's external_id falls through to the error log
                    ' and is left unchanged.
                    Dim user As UserData = tblUsersByExternalID.Item(badge.external_data)
                    If badge IsNot Nothing AndAlso user IsNot Nothing Then
                        ' A disabled user's badge is only marked when it has no other invalid
                        ' reason, so an existing reason is kept. When the user is re-enabled, only
                        ' the "User Disabled" marker is cleared; other reasons stay.
                        If Not user.active AndAlso String.IsNullOrEmpty(badge.invalid) Then
                            badge.invalid = "User Disabled"
                        ElseIf user.active AndAlso badge.invalid = "User Disabled" Then
                            badge.invalid = ""
                        End If
                    Else
                        RaiseLoggedEvent(sender, String.Concat("Error Checking for User Disabled Badges. Badge External_Data ID: ", badge.external_data), Logging.LOG_TYPE.ERR)
                    End If
                Catch ex As OperationCanceledException
                    ' Cancellation must escape the per-badge handler. Any other error is logged
                    ' and the loop moves on to the next badge.
                    Throw
                Catch ex As Exception
                    RaiseLoggedEvent(sender, String.Concat("Error Checking for User Disabled Badges. Badge External_Data ID: ", badge.external_data), Logging.LOG_TYPE.ERR)
                End Try
            Next
            RaiseLoggedEvent(sender, "Finish For User Disabled Badges", Logging.LOG_TYPE.TRACE)

            'If we had some invalid badges, lets update them here
            If lstBadges.Count > 0 Then
                RaiseLoggedEvent(sender, "Starting Badges Updated", Logging.LOG_TYPE.TRACE)
                RaiseBadgesUpdated(sender, lstBadges)
                RaiseLoggedEvent(sender, "Finished Badges Updated", Logging.LOG_TYPE.TRACE)
            End If

            Dim lstGroups As List(Of BaseData) = Nothing
            ' On a full sync the enterprise objects are updated after users and badges, and the
            ' clearance list comes back in lstGroups for the group-membership step.
            If bRes Then bRes = RunPartialUpdates(sender, sError, True, lstGroups)

            'See lstGroups in RunPartialUpdates above, it should contain all the groups data when bFullSync is True
            If m_bLoopThroughGroups AndAlso lstGroups IsNot Nothing Then
                If bRes Then bRes = UpdateGroupsUsersPagination(sender, lstGroups)
            Else
                If bRes Then _
                    bRes = _
                        UpdateGenericCCURETable(sender, GetType(PersonnelClearancePair), "groups_users", Nothing,
                                                AddressOf MapGroupsUsersData, Nothing, AddressOf RaiseGroupsUsersUpdated,
                                                AddressOf RaiseGroupsUsersRemoved, "")
            End If

            'Update User Profiles
            If bRes Then bRes = UpdateClearanceUserProfiles(sender)

        Catch exThread As OperationCanceledException
            ' Cancellation is rethrown so it is not logged as a failed update.
            Throw
        Catch ex As Exception
            bRes = False
            sError = GetExceptionText(ex, 25)
        End Try

        If Not bRes Then
            RaiseLoggedEvent(sender, "Full Table Update Finished with Error" & vbCrLf & sError & Now.ToLongTimeString, Logging.LOG_TYPE.ERR)
        Else
            RaiseLoggedEvent(sender, "Full Table Update Finished:  " & Now.ToLongTimeString, Logging.LOG_TYPE.RESULTS)
        End If

        Return bRes
    End Function

#End Region

#Region "Other"

#End Region
    ' dynamic assembly resolver - will locate assemblies linked in project on demand
    Private Function OnAssemblyResolve(sender As Object, args As ResolveEventArgs) As Assembly
        Dim currentAssembly As Assembly
        Dim assemblyFound As Assembly = Nothing
        Dim requestedAssemblyName As New AssemblyName(args.Name)

        ' Resource and XmlSerializers requests are not looked up here. Returning Nothing lets the
        ' runtime continue its normal resolution, and nothing is probed when no path is set.
        If String.IsNullOrEmpty(m_sCCUREPath) OrElse
           requestedAssemblyName.Name.ToLower().EndsWith(".resources") OrElse requestedAssemblyName.Name.ToLower().EndsWith(".xmlserializers") Then Return Nothing

        Dim sFileName = Path.Combine(m_sCCUREPath, requestedAssemblyName.Name & ".dll")

        Try
            If Not String.IsNullOrEmpty(sFileName) Then
                ' LoadFrom is only tried when the file exists. A missing file returns Nothing, so
                ' this resolver does not satisfy the request.
                currentAssembly = If(File.Exists(sFileName), Assembly.LoadFrom(sFileName), Nothing)
                assemblyFound = currentAssembly
                If currentAssembly Is Nothing Then
                    Console.WriteLine(String.Format("The assembly resolver was unable to locate the specified assembly: {0} in the location: {1}", sFileName, m_sCCUREPath))
                End If
            End If
        Catch ex As Exception
            ' Any load error is written to the console and the request returns Nothing instead of
            ' throwing out of the resolve event.
            Console.WriteLine("An exception was caught trying to locate a specified assembly: {0}. Description {1}",
                              args.Name, ex.Message)
            assemblyFound = Nothing
        End Try

        Return assemblyFound
    End Function
End Class
