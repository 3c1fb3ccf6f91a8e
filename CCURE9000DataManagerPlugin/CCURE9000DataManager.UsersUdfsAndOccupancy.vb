' Pulls group membership, user-defined field definitions, occupancy and personnel records from the
' access-control server and hands them to the plugin through its Raise… events. Each routine
' queries the server through ClientServerConnection.Instance, treats a ServerResult reply as a
' fault to log, maps rows with the Map… helpers and raises the mapped lists. Removal events come
' from GetDeletedRecords only after the pass has succeeded. Personnel are read page by page and
' flushed in batches, while UDF badges gathered during mapping are passed back to the caller by
' reference. Wherever an exception is caught, OperationCanceledException is rethrown so that
' cancellation stops the sync, and other exceptions are logged.
Imports DataManagerBase
Imports DataManagerBase.cBaseDataManager
Imports System.Data.Common
Imports ReaderData = Ralvaria.Models.ReaderData
Imports ControllerData = Ralvaria.Models.ControllerData
Imports UserData = Ralvaria.Models.UserData
Imports CardholderCategoryData = Ralvaria.Models.CardholderCategoryData
Imports EnrollmentReaderData = Ralvaria.Models.EnrollmentReaderData
Imports CardData = Ralvaria.Models.CardData
Imports SoftwareHouse.CrossFire.Common
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports LogMessageFormats = SoftwareHouse.NextGen.Common.LogMessageFormats
Imports SIPModels = Ralvaria.Models.SIPModels
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManagerPlugin.SQLImportDataManager

#Region "Members"

#End Region

#Region "Tables Update "

    ''' <summary>
    ''' Builds the full set of group-to-user pairs by querying PersonnelClearancePair once per group
    ''' and filtering on that group's external_id. Removal and update events are raised only if
    ''' every group query succeeded. Returns False at the first failing group.
    ''' </summary>
    Private Function UpdateGroupsUsersPagination(ByVal sender As Object, lsGroups As List(Of Ralvaria.Models.BaseData)) As Boolean

        Dim bRetVal As Boolean = True
        Dim lsAllGroupsUsers As New List(Of Ralvaria.Models.BaseData)

        For Each grp As Ralvaria.Models.BaseData In lsGroups
            ' The external_id is concatenated directly into the filter, so for a group with
            ' external_id 17 the filter reads "(ClearanceID = 17 )".
            Dim sWhere As String = "(ClearanceID = " & grp.external_id & " )"
            Dim lsGroupsUsers As New List(Of Ralvaria.Models.BaseData)

            RaiseLoggedEvent(sender, "Updating groups users Groups ID: " & grp.external_id, LOG_TYPE.DISK_AND_EVENT_LOG_VERBOSE)
            ' lsGroupsUsers is filled by UpdateGenericCCURETable through MapGroupsUsersData. It is
            ' recreated for each group so that each log line reports only that group's count.
            bRetVal = UpdateGenericCCURETable(sender, GetType(PersonnelClearancePair),
                                   "groups_users",
                                   Nothing,
                                   AddressOf MapGroupsUsersData,
                                   Nothing, Nothing, Nothing, sWhere,
                                   Nothing, Nothing, Nothing, lsGroupsUsers)

            lsAllGroupsUsers.AddRange(lsGroupsUsers)
            RaiseLoggedEvent(sender, "Added groups readers Users ID: " & grp.external_id & " Size:" & lsGroupsUsers.Count, LOG_TYPE.DISK_AND_EVENT_LOG_VERBOSE)
            ' Stops at the first failure. Later groups are never queried, and the block below is
            ' skipped, so no removals are computed from an incomplete set.
            If Not bRetVal Then Exit For
        Next

        RaiseLoggedEvent(sender, "Groups Users Query Complete", LOG_TYPE.DISK_AND_EVENT_LOG_VERBOSE)

        If bRetVal Then
            ' GetDeletedRecords compares the complete accumulated list against the stored
            ' groups_users table. This is why pairs from all groups are collected before the
            ' comparison is made instead of handling each group separately.
            Dim lsDeletedRecords As List(Of Ralvaria.Models.BaseData) = GetDeletedRecords(sender, "groups_users", lsAllGroupsUsers, True, Nothing)
            If lsDeletedRecords.Count > 0 Then RaiseGroupsUsersRemoved(sender, lsDeletedRecords)

            If lsAllGroupsUsers.Count > 0 Then
                RaiseGroupsUsersUpdated(sender, lsAllGroupsUsers)
            End If
        End If

        Return bRetVal

    End Function

    ''' <summary>
    ''' Reads the Personnel field descriptors from the server in the current UI culture and maps
    ''' each descriptor flagged IsUdf through MapUDFData. sErr is not written here. On a logged
    ''' fault or exception, whatever was mapped so far is returned, which may be an empty list.
    ''' </summary>
    Private Function GetExtraUDFs(ByVal sender As Object, ByRef sErr As String) As List(Of Ralvaria.Models.BaseData)
        Dim lsUDFs As New List(Of Ralvaria.Models.BaseData)

        Try
            Dim oSchema As Object = ClientServerConnection.Instance.GetSchemaCollection("SoftwareHouse.NextGen.Common.SecurityObjects.Personnel", GetType(FieldDescriptor).FullName, System.Globalization.CultureInfo.CurrentCulture.Name)

            Dim colFields As ObservableDSOCollection = Nothing
            ' The schema call returns either a collection or a ServerResult carrying a fault. Any
            ' other result leaves colFields as Nothing, and an empty list is returned.
            If (oSchema IsNot Nothing) Then
                If (TypeOf (oSchema) Is ObservableDSOCollection) Then
                    colFields = CType(oSchema, ObservableDSOCollection)
                ElseIf (TypeOf (oSchema) Is SoftwareHouse.CrossFire.Common.Core.ServerResult) Then
                    RaiseLoggedEvent(sender, CType(oSchema, SoftwareHouse.CrossFire.Common.Core.ServerResult).Fault.Message, LOG_TYPE.DISK_AND_EVENT_LOG)
                End If
            End If
            If colFields IsNot Nothing Then
                'At this stage we can manipuate the object as we please
                For Each cCoreDSO As CoreDSO In colFields
                    ' Descriptors without an IsUdf key are skipped, as are those where IsUdf is
                    ' False. This keeps built-in Personnel fields out of the UDF list.
                    If cCoreDSO.ContainsKey("IsUdf") AndAlso CBool(cCoreDSO.Item("IsUdf")) Then
                        Dim uDf As Ralvaria.Models.BaseData = MapUDFData(sender, cCoreDSO)
                        If uDf IsNot Nothing Then lsUDFs.Add(uDf)
                    End If
                Next

            End If

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            RaiseLoggedEvent(sender, "Error in UpdateUDFs: " & GetExceptionText(ex, 25), LOG_TYPE.DISK_AND_EVENT_LOG)
        End Try
        Return lsUDFs
    End Function


    ''' <summary>
    ''' Runs the base UpdateUDFs with one fixed field name, prefixed by GetExternalIDPrefix, and
    ''' with GetExtraUDFs as the callback that supplies the server's own UDFs. Failure is logged
    ''' with the error text the base call returns.
    ''' </summary>
    Private Function UpdateUDFsCCure(ByVal sender As Object) As Boolean
        Dim sErr As String = ""

        Dim UDFs As New List(Of String)
        UDFs.Add(GetExternalIDPrefix() & "InnometriksFieldToMap")

        Dim bRes As Boolean = Me.UpdateUDFs(sender, sErr, UDFs, Nothing, Nothing, AddressOf GetExtraUDFs)

        If Not bRes Then
            RaiseLoggedEvent(sender, "Failed to update UDFs: " & sErr, LOG_TYPE.DISK_AND_EVENT_LOG)
        End If

        Return bRes
    End Function

    ''' <summary>
    ''' Always reports success. Any problem inside UpdateUserOccupancy is only logged, except
    ''' cancellation, which propagates.
    ''' </summary>
    Public Overrides Function UpdateOccupancy(ByVal sender As Object) As Boolean
        UpdateUserOccupancy(sender)
        Return True
    End Function

    ''' <summary>
    ''' Does nothing unless m_bPullOccupancy is set. It asks the server for each Personnel record's
    ''' last area and access time, maps each row to UserLastZoneData and raises one update with
    ''' everything mapped.
    ''' </summary>
    Private Sub UpdateUserOccupancy(ByVal sender As Object)
        Try
            If Me.m_bPullOccupancy = True Then
                Dim lsOccupancyList As New List(Of Ralvaria.Models.BaseData)

                ' Dim Criteria(2) declares three slots, indexes 0 to 2, which matches the three
                ' columns requested below.
                Dim Criteria(2) As String

                Criteria(0) = "ObjectID"
                Criteria(1) = "AreaID"
                Criteria(2) = "AreaAccessTime"

                Dim SearchCriteria As New SoftwareHouse.CrossFire.Common.Core.CollectionCriteria(GetType(SoftwareHouse.NextGen.Common.SecurityObjects.Personnel), Nothing, Nothing, Criteria)

                Dim sResult As Object = ClientServerConnection.Instance.FindCollection(SearchCriteria)
                Dim count As Integer = 0

                ' A reply that is neither a DataServiceCollection nor a ServerResult leaves count
                ' at 0. The method then logs zero records and raises nothing.
                If TypeOf (sResult) Is DataServiceCollection Then
                    count = sResult.Count
                    RaiseLoggedEvent(sender, "Occupancy Records Queried: " & CStr(count), LOG_TYPE.LOG_ONLY)
                ElseIf TypeOf (sResult) Is SoftwareHouse.CrossFire.Common.Core.ServerResult Then
                    RaiseLoggedEvent(sender, CType(sResult, SoftwareHouse.CrossFire.Common.Core.ServerResult).Fault.Message, LOG_TYPE.DISK_AND_EVENT_LOG)
                    Exit Sub
                End If


                If count > 0 Then

                    Dim pDBConn As DbConnection = Nothing
                    Try
                        ' One connection is opened for the whole result and shared by every
                        ' MapUserLastZoneData call. The Finally block closes and disposes it even
                        ' if mapping throws.
                        pDBConn = g_dbConn.CreateDbConnection("")

                        pDBConn.Open()
                        Dim dsoColl As DataServiceLayer.IDataServiceCollection = CType(sResult, DataServiceLayer.IDataServiceCollection)

                        For Each row As DataRow In dsoColl.DataTable.Rows
                            Dim newObj As Ralvaria.Models.UserLastZoneData = MapUserLastZoneData(sender, row, pDBConn, Nothing)
                            If newObj IsNot Nothing Then
                                lsOccupancyList.Add(newObj)
                            End If
                        Next
                    Catch ex As OperationCanceledException
                        Throw ex
                    Catch ex As Exception
                        ' A mapping error ends the row loop, but rows mapped before it stay in
                        ' lsOccupancyList and are still raised below.
                        RaiseLoggedEvent(sender, "Error in CCURE Getting Occupancy Data: " & GetExceptionText(ex, 25), LOG_TYPE.DISK_AND_EVENT_LOG)
                    Finally
                        If pDBConn IsNot Nothing Then
                            If pDBConn.State = ConnectionState.Open Then
                                pDBConn.Close()
                            End If
                            pDBConn.Dispose()
                            pDBConn = Nothing
                        End If
                    End Try

                End If

                RaiseLoggedEvent(sender, "Occupancy Records Updating: " & CStr(lsOccupancyList.Count), LOG_TYPE.LOG_ONLY)
                If lsOccupancyList.Count > 0 Then
                    RaiseUsersLastZoneUpdated(sender, lsOccupancyList, False)
                End If

            End If

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            RaiseLoggedEvent(sender, "Error in CCURE Getting Occupancy Sync: " & GetExceptionText(ex, 25), LOG_TYPE.DISK_AND_EVENT_LOG)
        End Try

    End Sub


    ''' <summary>
    ''' Reads all Personnel from the server, paged or in one request, and maps each row through
    ''' MapUserData. Users and pictures are raised in batches, and users missing from the server are
    ''' removed only after a complete, successful read. lstAllUsers must be a list supplied by the
    ''' caller, because every mapped user is appended to it. The UDF badge lists are filled for the
    ''' caller by MapUserData and the badge check below.
    ''' </summary>
    Private Function UpdateUsersAndPictures(ByVal sender As Object, ByRef lstAllUsers As List(Of Ralvaria.Models.BaseData), ByRef lstUDFBadges As List(Of Ralvaria.Models.BaseData), ByRef lstUDFBadgesRemoved As List(Of Ralvaria.Models.BaseData)) As Boolean
        Dim bRes As Boolean = True


        If Me.m_sAdditionalUDFForBadge IsNot Nothing Then
            lstUDFBadges = New List(Of Ralvaria.Models.BaseData)
        End If

        ' Collects the ObjectIDs of personnel types that can be visitors, which MapUserData
        ' receives. A row with a null ObjectID is added as -1.
        Dim visitors As New List(Of Integer)
        Dim dsoColl As DataServiceLayer.IDataServiceCollection = Nothing
        Dim oPersonnelTypeCollection As Object

        oPersonnelTypeCollection = ClientServerConnection.Instance.FindCollection(GetType(PersonnelType), "", Nothing)

        ' If personnel types cannot be read, bRes is False and no personnel are fetched.
        If oPersonnelTypeCollection Is Nothing Then
            bRes = False
        ElseIf TypeOf (oPersonnelTypeCollection) Is DataServiceLayer.DataServiceCollection Then
            dsoColl = CType(oPersonnelTypeCollection, DataServiceLayer.IDataServiceCollection)
        ElseIf TypeOf (oPersonnelTypeCollection) Is SoftwareHouse.CrossFire.Common.Core.ServerResult Then
            bRes = False
            RaiseLoggedEvent(sender, CType(oPersonnelTypeCollection, SoftwareHouse.CrossFire.Common.Core.ServerResult).Fault.Message, LOG_TYPE.DISK_AND_EVENT_LOG)
        End If

        If bRes AndAlso dsoColl IsNot Nothing Then
            For Each row As DataRow In dsoColl.DataTable.Rows
                If NullToBoolean(row("CanBeVisitor")) Then
                    visitors.Add(NullToInteger(row("ObjectID"), -1))
                End If
            Next
        End If

        Dim lsUpdatedUsers As New List(Of Ralvaria.Models.BaseData)
        Dim lsUpdatedUsersFull As New List(Of Ralvaria.Models.BaseData)
        Dim lsPictures As New List(Of Ralvaria.Models.BaseData)
        Dim lsDeletedUsers As New List(Of Ralvaria.Models.BaseData)

        Dim bContinueSync As Boolean = True

        Try

            Dim cols(0) As String
            cols(0) = "ObjectID"

            Dim whereCriteria As String = Nothing
            If m_bIgnoreDisabledPersonnel Then
                whereCriteria = "Disabled = 0"
            Else
                whereCriteria = Nothing
            End If

            ' This query fetches only ObjectID to get the total count that bounds the page loop.
            ' It takes the same Disabled filter as the pages, so the count matches what they bring.
            Dim SearchCriteria As New SoftwareHouse.CrossFire.Common.Core.CollectionCriteria(GetType(SoftwareHouse.NextGen.Common.SecurityObjects.Personnel), whereCriteria, Nothing, cols, SoftwareHouse.CrossFire.Common.Core.CollectionOptions.WITH_HINT)
            Dim sResult As Object = ClientServerConnection.Instance.FindCollection(SearchCriteria)

            Dim iTotalCount As Integer = 0

            If TypeOf (sResult) Is DataServiceCollection Then
                ' If the reply is not a collection, iTotalCount stays 0 and the page loop never
                ' runs. A ServerResult also sets bRes to False, so no deletions follow.
                iTotalCount = sResult.Count
            ElseIf TypeOf (sResult) Is SoftwareHouse.CrossFire.Common.Core.ServerResult Then
                bRes = False
                RaiseLoggedEvent(sender, CType(sResult, SoftwareHouse.CrossFire.Common.Core.ServerResult).Fault.Message, LOG_TYPE.DISK_AND_EVENT_LOG)
            End If
            Dim iPersonnelCount As Integer = 0
            ' Without pagination, one request is made with page size 50 and page number 0. With
            ' pagination, pages are numbered from 1 and sized by m_iPaginationSize.
            Dim pageSize As Integer = 50
            Dim pageNumber As Integer = 0

            Dim iTotalPersonnelProcessed As Integer = 0
            If m_bEnablePagination Then
                pageSize = m_iPaginationSize
                pageNumber = 1
            End If

            Do While bRes AndAlso iTotalPersonnelProcessed < iTotalCount

                If m_bIgnoreDisabledPersonnel Then
                    whereCriteria = "Disabled = 0"
                Else
                    whereCriteria = Nothing
                End If
                Dim personnelCriteria As New SoftwareHouse.CrossFire.Common.Core.CollectionCriteria(GetType(SoftwareHouse.NextGen.Common.SecurityObjects.Personnel), whereCriteria, Nothing) With {
                    .PageSize = pageSize,
                    .PageNumber = pageNumber
                }

                ' iPersonnelCount is only the upper end shown in the progress log. For example,
                ' with 100 processed, page size 50 and a total of 120, it becomes 150, is capped
                ' to 120, and the log shows "(120/120)".
                iPersonnelCount = iTotalPersonnelProcessed + pageSize
                If iPersonnelCount > iTotalCount Then iPersonnelCount = iTotalCount

                RaiseLoggedEvent(sender, "Retrieving Personnel by Page. (" & CStr(iPersonnelCount) & "/" & CStr(iTotalCount) & ")", LOG_TYPE.DISK_AND_EVENT_LOG_VERBOSE)

                Dim oldHeartBeat As Boolean = ClientServerConnection.Instance.HeartBeat
                ClientServerConnection.Instance.HeartBeat = True


                Dim personnelResult As Object = ClientServerConnection.Instance.FindCollection(personnelCriteria)


                If TypeOf (personnelResult) Is SoftwareHouse.CrossFire.Common.Core.ServerResult Then
                    Dim serverResult As SoftwareHouse.CrossFire.Common.Core.ServerResult = CType(personnelResult, SoftwareHouse.CrossFire.Common.Core.ServerResult)

                    RaiseLoggedEvent(sender, serverResult.Fault.Message, LOG_TYPE.DISK_AND_EVENT_LOG)
                    bRes = False
                ElseIf CType(personnelResult, DataServiceLayer.IDataServiceCollection).Count = 0 Then
                    Exit Do
                End If
                If bRes Then
                    Dim pageOfPersonnel As DataServiceLayer.IDataServiceCollection = CType(personnelResult, DataServiceLayer.IDataServiceCollection)

                    Dim completeCollection As Boolean = dsoColl.CompleteCollection
                    Dim totalRows As Integer = dsoColl.TotalRowsInAllPages
                    ' Progress is counted by rows actually returned, not by pageSize, so a short
                    ' last page still ends the loop once the total is reached.
                    iTotalPersonnelProcessed += pageOfPersonnel.Count


                    RaiseLoggedEvent(sender, "Personnel Count=" & pageOfPersonnel.Count & ", Total Count= " & iTotalPersonnelProcessed, LOG_TYPE.TRACE)

                    Try
                        Dim index As Integer = 0
                        For Each r As DataRow In pageOfPersonnel.DataTable.Rows


                            Dim pic As Ralvaria.Models.PictureData = Nothing
                            ' MapUserData may return Nothing for a row it rejects, and such a row
                            ' contributes no user or picture. It can also append to the two badge
                            ' lists and return a picture through pic.
                            Dim usr As UserData = MapUserData(sender, r, lstUDFBadges, lstUDFBadgesRemoved, pic, visitors)
                            If usr IsNot Nothing Then
                                Dim baseUsr As New Ralvaria.Models.BaseData()
                                baseUsr.external_id = usr.external_id
                                ' lsUpdatedUsers keeps only external_id and is never cleared. It
                                ' is the full list later compared against the users table for
                                ' deletions, while lsUpdatedUsersFull is flushed and cleared in
                                ' batches.
                                lsUpdatedUsers.Add(baseUsr)
                                lsUpdatedUsersFull.Add(usr)

                                lstAllUsers.Add(usr)
                                If pic IsNot Nothing Then lsPictures.Add(pic)
                            End If
                            index += 1
                            ' pageLimit is the size of the current batch's source. With pagination
                            ' it is this page's row count. Without pagination it is
                            ' iTotalPersonnelProcessed, which equals the single page's row count
                            ' because only one page is read.
                            Dim pageLimit As Integer
                            If m_bEnablePagination = True Then
                                pageLimit = pageOfPersonnel.DataTable.Rows.Count
                            Else
                                pageLimit = iTotalPersonnelProcessed
                            End If
                            ' Flushes every 500 rows and at the end of the page. For example, a
                            ' 1200-row page flushes at 500, 1000 and 1200.
                            If index Mod 500 = 0 OrElse index = pageLimit Then
                                RaiseLoggedEvent(sender, "Personnel Mapping " & index & "/" & pageLimit, LOG_TYPE.TRACE)

                                If m_bUsePersonnelTypeForCompany Or Not String.IsNullOrWhiteSpace(Me.m_sAdditionalUDFForBadge) Then

                                    Using oDbConn As DbConnection = g_dbConn.CreateDbConnection("")

                                        oDbConn.Open()

                                        Dim companiesMapping As Hashtable = Nothing
                                        ' get companies table in id=external Id
                                        If m_bUsePersonnelTypeForCompany AndAlso lsUpdatedUsersFull.Count > 0 Then
                                            ' The companies table is loaded into a hashtable keyed
                                            ' by external_id. Each user's external_data_2 is then
                                            ' looked up in it. A missing key gives Nothing, which
                                            ' CInt turns into 0.
                                            companiesMapping = GetTableMappingsIntoHashTable(sender, "companies", "external_id", False, oDbConn, Nothing)
                                        End If

                                        For Each user As UserData In lsUpdatedUsersFull
                                            If m_bUsePersonnelTypeForCompany Then
                                                user.company_id = CInt(companiesMapping(user.external_data_2))
                                            End If
                                            If Not String.IsNullOrWhiteSpace(Me.m_sAdditionalUDFForBadge) Then
                                                ' The badge ID is the configured UDF name, an
                                                ' underscore and the user's external_id; for
                                                ' example, "Badge" and user 42 give "Badge_42".
                                                Dim sUserBadgeUDFID As String = Me.m_sAdditionalUDFForBadge & "_" & user.external_id
                                                Dim userBadgeUDFBaseID As Integer = g_dbConn.GetIDFromField(sUserBadgeUDFID, "badges", "external_id", -1, False, oDbConn, Nothing, False)
                                                ' A badge stored locally under this ID but not
                                                ' produced in this run is queued in
                                                ' lstUDFBadgesRemoved for removal. A badge still
                                                ' present in lstUDFBadges is kept.
                                                If userBadgeUDFBaseID <> -1 Then

                                                    'Add the badge to list for removal when the prefix is the same for a removed or disabled badge... 
                                                    'ISSUE: A user with multiple badges can run into the issue of matching prefixes so when we are removing the items 
                                                    'we should check if it matches a user id's badge ID here as well. If this scenario happens we should not remove this badge type.
                                                    Dim UdfBadgeExist As Boolean = False

                                                    For Each badge As Ralvaria.Models.BadgeData In lstUDFBadges
                                                        If badge.external_id = sUserBadgeUDFID Then
                                                            UdfBadgeExist = True
                                                            Exit For
                                                        End If
                                                    Next

                                                    If Not UdfBadgeExist Then
                                                        Dim badgeUDF As New Ralvaria.Models.BadgeData
                                                        badgeUDF.id = userBadgeUDFBaseID
                                                        badgeUDF.external_id = sUserBadgeUDFID

                                                        lstUDFBadgesRemoved.Add(badgeUDF)
                                                    End If
                                                End If
                                            End If

                                        Next
                                        oDbConn.Close()
                                    End Using
                                End If

                                If lsUpdatedUsersFull.Count > 0 Then
                                    ' Company IDs must be filled in before the raise, because the
                                    ' list is cleared right after it is sent.
                                    RaiseUsersUpdated(sender, lsUpdatedUsersFull, Nothing)
                                    lsUpdatedUsersFull.Clear()
                                End If

                                If lsPictures.Count > 0 Then
                                    RaisePicturesUpdated(sender, lsPictures)
                                    lsPictures.Clear()
                                End If
                            End If
                        Next
                    Catch ex As OperationCanceledException
                        Throw ex
                    Catch ex As Exception
                        RaiseLoggedEvent(sender, GetExceptionText(ex, 25), LOG_TYPE.DISK_AND_EVENT_LOG)
                        ' Returning here skips the UDF badge user mapping and the deletion check.
                        ' Batches already raised are not undone.
                        Return False

                    End Try

                Else
                    bRes = False
                    Exit Do
                End If
                ' pageNumber is 0 only when pagination is off, so a single read is all there is.
                ' If that read returned fewer rows than the total count, bContinueSync is cleared
                ' so that users not yet read are not treated as deleted.
                If (pageNumber = 0) Then
                    If iTotalPersonnelProcessed >= iTotalCount Then
                        Exit Do
                    Else
                        bContinueSync = False
                        RaiseLoggedEvent(sender, "Error Updating All Users. Deleting Users Disabled", LOG_TYPE.DISK_AND_EVENT_LOG)
                        Exit Do
                    End If
                End If
                ' Advances to the next page only in paginated mode. The non-paginated case always
                ' leaves the loop above.
                pageNumber += 1
            Loop

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            RaiseLoggedEvent(sender, GetExceptionText(ex, 25), LOG_TYPE.DISK_AND_EVENT_LOG)
            bRes = False
        End Try
        If bRes Then
            Try
                ' Sets each UDF badge's user_id by looking up the badge's external_data in
                ' users.external_id, or -1 if none is found. An error here is logged but leaves
                ' bRes unchanged.
                If lstUDFBadges.Count > 0 Then
                    RaiseLoggedEvent(sender, "UDF Badge Mapping for User IDs", LOG_TYPE.TRACE)
                    Using pDBConn As DbConnection = g_dbConn.CreateDbConnection("")
                        pDBConn.Open()
                        For Each badge As Ralvaria.Models.BadgeData In lstUDFBadges
                            badge.user_id = g_dbConn.GetIDFromField(badge.external_data, "users", "external_id", -1, False, pDBConn, Nothing, False)
                        Next
                        pDBConn.Close()
                    End Using

                End If
            Catch ex As OperationCanceledException
                Throw ex
            Catch ex As Exception
                RaiseLoggedEvent(sender, "Error Updating Company Mapping: " & GetExceptionText(ex, 25), LOG_TYPE.DISK_AND_EVENT_LOG)
            End Try

        End If


        If bRes Then
            'We will run this check when we are getting all users. 
            If bContinueSync Then
                ' Runs only after a successful pass that read all users. It compares every
                ' external_id seen across all pages with the stored users table.
                lsDeletedUsers = GetDeletedRecords(sender, "users", lsUpdatedUsers, True, Nothing)

                If lsDeletedUsers.Count > 0 Then RaiseUsersRemoved(sender, lsDeletedUsers)
            End If
        End If
        Return bRes
    End Function

    ''' <summary>
    ''' Scans the list in order and, on the first external_id match, returns True with that entry
    ''' cast to BadgeData in UDFBadge. When nothing matches, it returns False and UDFBadge keeps the
    ''' value the caller passed in. A matching entry that is not a BadgeData makes the cast throw
    ''' InvalidCastException.
    ''' </summary>
    Private Function UDFListContainsRecord(lstUDFBadges As List(Of Ralvaria.Models.BaseData), sUserBadgeUDFID As String, ByRef UDFBadge As Ralvaria.Models.BadgeData) As Boolean
        Dim bRes As Boolean = False

        For Each badge As Ralvaria.Models.BaseData In lstUDFBadges
            If badge.external_id = sUserBadgeUDFID Then
                bRes = True
                UDFBadge = CType(badge, Ralvaria.Models.BadgeData)
                Exit For
            End If
        Next

        Return bRes
    End Function

#End Region

End Class
