' Keeps the plugin's records in step with CCURE 9000 in two ways: by reacting to live events from
' the client-server connection, and by running full table syncs. JournalEventHandler turns journal
' messages about iStarDoor objects into activity or user-last-zone records. SoftwareEventHandler
' either queues object create, change and delete events or processes them at once.
' StopWatchingTables removes those callbacks. UpdateGenericCCURETable is the shared sync step: it
' fetches a collection, maps each row through one of three delegates, and then reports deleted and
' updated records. UpdateGroupsReaders calls it once per clearance, while UpdateDoorData handles
' doors and door-area links on its own; where these methods catch exceptions,
' OperationCanceledException is rethrown.
Imports System.Runtime.InteropServices
Imports SQLImportDataManagerPlugin.SQLImportDataManager
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.CrossFire.Common.CachedValue
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports SoftwareHouse.CrossFire.Common.Core
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports Ralvaria.Utilities
Imports System.Data.Odbc.OdbcCommandBuilder
Imports SoftwareHouse.NextGen.Common.LogMessageFormats
Imports System.Windows.Forms
Imports SoftwareHouse.CrossFire.Common.EventServer
Imports Ralvaria.Models
Imports SoftwareHouse.CrossFire.Common.ObjectDefinitions
Imports SoftwareHouse.NextGen.Common.SecurityObjectDefinitions
Imports System.Reflection
Imports System.Data.OleDb
Imports System.Security.Cryptography

Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManagerPlugin.SQLImportDataManager

    ''' <summary>
    ''' Handles a journal callback in which sender is the journal's primary object and e carries the
    ''' message type and a secondary object; only door-related journals produce output.
    ''' </summary>
    Private Sub JournalEventHandler(ByVal sender As Object, e As EventArgs)

        ' When both flags are off, the event is dropped without logging, so journals cost nothing
        ' unless activities or occupancy are enabled.
        If (m_bActivitiesFromDM Or m_bPullOccupancy) Then
            ' TryCast yields Nothing for any other EventArgs type, which sends the event to the
            ' "missing expected arguments" log branch below.
            Dim objData As MessageProxyEventArgs = TryCast(e, MessageProxyEventArgs)
            Dim lsUsersLastZoneTargetEnabled As New List(Of BaseData)
            Dim lsUpdates As New List(Of BaseData)
            Try
                If (m_bVerboseJournalLog) Then
                    RaiseLoggedEvent(sender, "Journal event received with primary object: " & vbCrLf & GetObjectAttributes(sender) & vbCrLf & "Arguments: " & GetObjectAttributes(e, sender), LOG_TYPE.DEBUG)
                End If
                If (objData IsNot Nothing) Then
                    If (objData.SecondaryObject IsNot Nothing) Then
                        Dim objData2 As CoreDSO = TryCast(objData.SecondaryObject, CoreDSO)
                        ' Journals whose secondary object is not an iStarDoor are ignored
                        ' silently; they get neither a log entry nor an update.
                        If (objData2 IsNot Nothing AndAlso objData2.TypeFullName = GetType(iStarDoor).FullName) Then
                            Dim objActivity As ActivityData = Nothing
                            ' Activities take precedence, so when both flags are set, occupancy is
                            ' never updated from journals.
                            If (m_bActivitiesFromDM) Then
                                ' DirectCast throws if sender is not a CoreDSO; the general Catch
                                ' below logs that as an error and does not rethrow it.
                                objActivity = MapActivityFromJournalEvent(sender, objData, DirectCast(sender, CoreDSO))
                                If (objActivity IsNot Nothing) Then
                                    lsUpdates.Add(objActivity)
                                    ' The list passed on holds at most one record, because each
                                    ' journal maps to a single activity.
                                    RaiseActivitiesAdded(sender, lsUpdates)
                                End If
                            ElseIf (m_bPullOccupancy And objData.MessageType = "CardAdmitted") Then

                                ' Only "CardAdmitted" messages move a user's last zone; other door
                                ' journals are ignored while in occupancy mode.
                                Dim objUserLastZone = MapUserLastZoneFromJournalEvent(sender, objData, DirectCast(sender, CoreDSO))
                                If (objUserLastZone IsNot Nothing) Then
                                    lsUsersLastZoneTargetEnabled.Add(objUserLastZone)
                                    RaiseUsersLastZoneUpdated(sender, lsUsersLastZoneTargetEnabled, False)
                                End If

                            End If
                        End If
                    Else
                        RaiseLoggedEvent(sender, "Journal entry is missing door object.", LOG_TYPE.DEBUG)
                    End If
                Else
                    RaiseLoggedEvent(sender, "Journal entry is missing expected arguments. Arguments: " & vbCrLf & GetObjectAttributes(e), LOG_TYPE.DEBUG)
                End If

            Catch ex As OperationCanceledException
                ' Cancellation is rethrown so that a shutdown is not swallowed as an ordinary
                ' logged error.
                Throw
            Catch ex As Exception
                RaiseLoggedEvent(sender, "Error in journal event handler: " & GetExceptionText(ex), LOG_TYPE.ERROR)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Receives the create, change and delete callbacks for the object types named in
    ''' StopWatchingTables; senders that are not CoreDSO are ignored.
    ''' </summary>
    Private Sub SoftwareEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        If (TypeOf (sender) Is CoreDSO) Then
            Dim objCoreDSO As CoreDSO = DirectCast(sender, CoreDSO)
            ' With the MSMQ flag set, the event is wrapped and queued for later processing;
            ' otherwise it is processed on this callback thread and raised straight away.
            If m_bEnableMSMQ Then
                RaiseLoggedEvent(sender, $"SoftwareEventHandler Object:{objCoreDSO.TypeFullName}", LOG_TYPE.DEBUG)
                ' The text in Exception is appended to the error log entry when queuing fails.
                Dim Exception As String = ""

                If InsertSoftwareEventObjectIntoMessageQueue(New CC9KSWEvent(objCoreDSO, e), Exception) Then
                    RaiseLoggedEvent(sender, $"Software Event Inserted for:{objCoreDSO.TypeFullName}", LOG_TYPE.DEBUG)
                Else
                    RaiseLoggedEvent(sender, $"Software Event Inserted Failed for:{objCoreDSO.TypeFullName}{vbCrLf}{Exception}", LOG_TYPE.ERROR)
                End If
            Else
                Dim lsUpdates As New List(Of BaseData)
                Dim strException As String = ""
                ' lsUpdates is raised as message-queue data only when processing returns True; a
                ' False result discards the event without logging here.
                If ProcessCCURESoftwareEvent(CType(sender, CoreDSO), e, lsUpdates, Nothing, Nothing, strException) Then
                    RaiseMessageQueueDataChanged(sender, lsUpdates)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Removes the event callbacks and then runs the base class teardown; each of the three
    ''' object-event calls passes the same eight type names.
    ''' </summary>
    Public Overrides Sub StopWatchingTables()
        Try
            ClientServerConnection.Instance.UnregisterClientCallback(GetType(ObjectCreatedEventArgs), {
                                                                     GetType(Personnel).FullName,
                                                                     GetType(Images).FullName,
                                                                     GetType(Area).FullName,
                                                                     GetType(Credential).FullName,
                                                                     GetType(Clearance).FullName,
                                                                     GetType(PersonnelClearancePair).FullName,
                                                                     GetType(PersonnelBadgeData).FullName,
                                                                     GetType(TimeInterval).FullName
                                                                     }, AddressOf SoftwareEventHandler)

            ClientServerConnection.Instance.UnregisterClientCallback(GetType(ObjectChangedEventArgs), {
                                                       GetType(Personnel).FullName,
                                                       GetType(Images).FullName,
                                                       GetType(Area).FullName,
                                                       GetType(Credential).FullName,
                                                       GetType(Clearance).FullName,
                                                       GetType(PersonnelClearancePair).FullName,
                                                       GetType(PersonnelBadgeData).FullName,
                                                       GetType(TimeInterval).FullName
                                                       }, AddressOf SoftwareEventHandler)

            ClientServerConnection.Instance.UnregisterClientCallback(GetType(ObjectDeletedEventArgs), {
                                                       GetType(Personnel).FullName,
                                                       GetType(Images).FullName,
                                                       GetType(Area).FullName,
                                                       GetType(Credential).FullName,
                                                       GetType(Clearance).FullName,
                                                       GetType(PersonnelClearancePair).FullName,
                                                       GetType(PersonnelBadgeData).FullName,
                                                       GetType(TimeInterval).FullName
                                                       }, AddressOf SoftwareEventHandler)


            ' The journal callback is removed by argument type alone, with no type-name filter.
            ClientServerConnection.Instance.UnregisterClientCallback(GetType(MessageProxyEventArgs), AddressOf JournalEventHandler)
        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            RaiseLoggedEvent(Me, "Error in StopWatchingTables: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        End Try
        ' This sits outside the Try, so base teardown still runs after any non-cancellation error
        ' in unregistering.
        MyBase.StopWatchingTables()
    End Sub

    ''' <summary>
    ''' Sync helper: exactly one mapper is used per row, chosen in this order:
    ''' mapRelatedDataFunction, then mapDualDataFunction, then mapDataFunction. lstAllRecords is
    ''' ByRef, so records are appended to a list the caller passes in. The method returns False if
    ''' the fetch fails or an exception occurs, and in that case no update or delete delegate is
    ''' called.
    ''' </summary>
    Private Function UpdateGenericCCURETable(ByVal sender As Object, _
                                     ByVal tCCURE9000Type As System.Type, _
                                     ByVal sXPETableName As String, _
                                     ByVal mapDataFunction As BaseDataDelegateMapData, _
                                     ByVal mapRelatedDataFunction As BaseDataLookupTableDelegateMapData, _
                                     ByVal mapDualDataFunction As BaseDataLookupTableTwoResultsDelegateMapData, _
                                     ByVal updatedFunction As DelegateRecordsUpdated, _
                                     ByVal deletedFunction As DelegateRecordDeleted, _
                                     Optional ByVal sWhere As String = "", _
                                     Optional ByVal aArgs() As String = Nothing, _
                                     Optional ByVal lstUDFBadges As List(Of BaseData) = Nothing, _
                                     Optional ByVal lstUDFBadgesRemoved As List(Of BaseData) = Nothing, _
                                     Optional ByRef lstAllRecords As List(Of BaseData) = Nothing) _
                                     As Boolean
        Dim bSuccess As Boolean = True
        ' A new list is created only when the caller supplied none, so records from earlier calls
        ' in a caller's list are kept.
        If lstAllRecords Is Nothing Then
            lstAllRecords = New List(Of BaseData)
        End If
        Dim lsDeleted As New List(Of BaseData)
        Dim dbConnToGetNames As DbConnection = Nothing
        Dim dbTran As DbTransaction = Nothing
        ' Deletion detection depends on this flag, because records missing from a partial
        ' collection do not prove they were deleted.
        Dim bCompleteCollection As Boolean = False


        Try
            RaiseLoggedEvent(sender, "Starting " & sXPETableName & " Sync", LOG_TYPE.DEBUG)

            Dim objSourceCollection As IDataServiceCollection = Nothing
            Dim objResult As Object = ClientServerConnection.Instance.FindCollection(tCCURE9000Type, sWhere, aArgs)
            If objResult IsNot Nothing Then
                ' A ServerResult marks a failed query; any other non-collection type leaves
                ' objSourceCollection as Nothing, and the sync fails further down.
                If TypeOf objResult Is DataServiceCollection Then
                    objSourceCollection = CType(objResult, IDataServiceCollection)
                ElseIf TypeOf objResult Is ServerResult Then
                    bSuccess = False
                    RaiseLoggedEvent(sender, objResult.Fault.Message, LOG_TYPE.ERROR)
                End If
                If bSuccess Then
                    If objSourceCollection IsNot Nothing Then

                        bCompleteCollection = objSourceCollection.CompleteCollection
                        ' A database connection and transaction are opened only for the two lookup
                        ' mappers, and only when rows exist; with zero rows, no mapper is called,
                        ' so the Nothing connection is never used.
                        If mapRelatedDataFunction IsNot Nothing OrElse
                        mapDualDataFunction IsNot Nothing Then
                            If objSourceCollection.DataTable.Rows.Count > 0 Then
                                dbConnToGetNames = g_dbConn.CreateDbConnection
                                dbConnToGetNames.Open()
                                dbTran = dbConnToGetNames.BeginTransaction
                            End If
                        End If

                        For Each row As DataRow In objSourceCollection.DataTable.Rows
                            Dim addRecord As BaseData = Nothing
                            If mapRelatedDataFunction IsNot Nothing Then
                                addRecord = mapRelatedDataFunction(sender, row, dbConnToGetNames, dbTran)
                            ElseIf mapDualDataFunction IsNot Nothing Then
                                Dim addRecord2 As BaseData = Nothing
                                ' The dual mapper can return two records; the second is added
                                ' before the first, and either one is skipped when it is Nothing.
                                mapDualDataFunction(sender, row, dbConnToGetNames, dbTran, addRecord, addRecord2)
                                If addRecord2 IsNot Nothing Then
                                    lstAllRecords.Add(addRecord2)
                                End If
                            Else
                                addRecord = mapDataFunction(sender, row)
                            End If

                            If addRecord IsNot Nothing Then
                                lstAllRecords.Add(addRecord)
                            End If
                        Next
                    Else
                        bSuccess = False
                    End If
                End If
            Else
                bSuccess = False
            End If


            ' The transaction commits only on success and is otherwise rolled back. If an
            ' exception jumps past this point, the transaction is left for the connection disposal
            ' in Finally.
            If dbTran IsNot Nothing Then
                If bSuccess Then
                    dbTran.Commit()
                Else
                    dbTran.Rollback()
                End If
                dbTran = Nothing
            End If


        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent(sender, "Error in UpdateGenericTable: " & vbCrLf & GetExceptionText(ex), LOG_TYPE.ERROR)
        Finally
            ' Runs on every exit path, including a rethrown cancellation, so the lookup connection
            ' is never left open.
            If dbConnToGetNames IsNot Nothing Then
                If dbConnToGetNames.State = ConnectionState.Open Then
                    dbConnToGetNames.Close()

                End If
                dbConnToGetNames.Dispose()
                dbConnToGetNames = Nothing
            End If
        End Try

        If bSuccess Then
            ' For badges, caller-supplied UDF badge records are added before deletion detection,
            ' so they count as present and are not reported removed.
            If sXPETableName = "badges" Then
                If lstUDFBadges IsNot Nothing Then
                    For Each BadgeUDF In lstUDFBadges
                        lstAllRecords.Add(BadgeUDF)
                    Next
                End If
            End If
            ' Deletions are computed only for a complete, unfiltered or name-filtered fetch with a
            ' delete delegate. For example, UpdateGroupsReaders passes "(ClearanceID = 12)" and no
            ' delete delegate, so it skips this block and detects deletions itself across all
            ' clearances.
            If bCompleteCollection AndAlso deletedFunction IsNot Nothing AndAlso (String.IsNullOrEmpty(sWhere) Or sWhere.Contains("name LIKE")) Then
                ' GetDeletedRecords is given the full mapped list for the named table and returns
                ' the records it treats as removed.
                lsDeleted = GetDeletedRecords(sender, sXPETableName, lstAllRecords)
                If sXPETableName = "badges" Then
                    ' The Nothing guard applies only to badges, where the removed UDF badges still
                    ' have to be appended to the list.
                    If lsDeleted Is Nothing Then
                        lsDeleted = New List(Of BaseData)
                    End If
                    If lstUDFBadgesRemoved IsNot Nothing Then
                        For Each BadgeUDF In lstUDFBadgesRemoved
                            lsDeleted.Add(BadgeUDF)
                        Next
                    End If
                End If
                ' Deletions are reported before updates, and both happen only on success.
                If lsDeleted.Count > 0 Then
                    deletedFunction(sender, lsDeleted)
                End If
            End If
            ' When the mapped list is empty, no update is raised, so an empty source table results
            ' in deletions only.
            If updatedFunction IsNot Nothing AndAlso lstAllRecords.Count > 0 Then
                updatedFunction(sender, lstAllRecords)
            End If
        End If
        RaiseLoggedEvent(sender, "Finishing " & sXPETableName & " Sync. Success:" & bSuccess, LOG_TYPE.DEBUG)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Syncs doors and their area links into one record list, then reports removed doors and
    ''' updated doors; it returns False when the door fetch fails.
    ''' </summary>
    Private Function UpdateDoorData(ByVal sender As Object) As Boolean
        Dim bSuccess As Boolean = True
        Dim lstRecords As New List(Of BaseData)
        Dim lsDeleted As New List(Of BaseData)
        Dim dbConnToGetNames As DbConnection = Nothing

        Try
            Dim objSourceCollection As IDataServiceCollection = Nothing
            Dim objResult As Object = Nothing

            If Not String.IsNullOrEmpty(m_sDoorFilter) Then
                ' Single quotes in the filter are doubled so that it stays a valid literal; for
                ' example, the filter O'Neil becomes name Like '%O''Neil%'.
                Dim sWhere As String = $"name Like '%{m_sDoorFilter.Replace("'", "''")}%'"
                objResult = ClientServerConnection.Instance.FindCollection(GetType(Door), sWhere)
            Else
                objResult = ClientServerConnection.Instance.FindCollection(GetType(Door), Nothing)
            End If

            ' A ServerResult is a failed query; its operation result, exception text and fault
            ' details are joined into one error log entry.
            If TypeOf objResult Is ServerResult Then

                Dim ocp As String = ""
                Dim Exception As String = ""
                Dim Fault As String = ""
                Dim NetServerResult = CType(objResult, ServerResult)
                If NetServerResult.OperationResult IsNot Nothing Then
                    ocp = NetServerResult.OperationResult.ToString()
                End If
                If NetServerResult.Exception IsNot Nothing Then
                    Exception = NetServerResult.Exception.Message
                    If NetServerResult.Exception.InnerException IsNot Nothing Then
                        Exception &= $"{vbCrLf}Inner Exception: " & NetServerResult.Exception.InnerException.Message
                    End If
                End If
                If NetServerResult.Fault IsNot Nothing Then
                    Fault = $"Fault Message: {NetServerResult.Fault.Message}{vbCrLf}"
                    Fault &= $"Fault Code{NetServerResult.Fault.FaultCode}{vbCrLf}"

                    Fault &= $"Resource id{NetServerResult.Fault.ResourceId}{vbCrLf}"

                    ' The resource argument names are listed only when there is at least one; each
                    ' is followed by ", ".
                    If NetServerResult.Fault.ResourceFullNameForArgs IsNot Nothing AndAlso
                        NetServerResult.Fault.ResourceFullNameForArgs.Count > 0 Then
                        Fault &= $"Resource Full Name for Args: "
                        For Each res In NetServerResult.Fault.ResourceFullNameForArgs
                            Fault &= $"{res}, "
                        Next
                        Fault &= $"{vbCrLf}"
                    End If
                End If
                RaiseLoggedEvent(sender, $"Door data returned Server Result. {vbCrLf}{ocp}{vbCrLf}{Exception}{vbCrLf}{Fault}", LOG_TYPE.ERROR)
                bSuccess = False
            Else
                ' If objResult is Nothing, this yields Nothing, and the sync fails below.
                objSourceCollection = CType(objResult, IDataServiceCollection)
            End If

            ' objSourceCollection is Nothing after a ServerResult or a Nothing result, and either
            ' case marks the sync as failed.
            If objSourceCollection IsNot Nothing Then

                ' The lookup connection is opened only when door rows exist. If there are none,
                ' the area-link rows below are still mapped, but with a Nothing connection.
                If objSourceCollection.DataTable.Rows.Count > 0 Then
                    dbConnToGetNames = g_dbConn.CreateDbConnection
                    dbConnToGetNames.Open()
                End If

                For Each doorRow As DataRow In objSourceCollection.DataTable.Rows
                    Dim addRecord As BaseData
                    addRecord = MapDoorData(sender, doorRow, dbConnToGetNames)
                    If addRecord IsNot Nothing Then
                        lstRecords.Add(addRecord)
                    End If
                Next

                Dim doorAreaCollection As IDataServiceCollection = Nothing

                Try
                    ' A failure to fetch area links is logged at SYSTEM level and does not fail
                    ' the sync, so doors are still reported without link data.
                    doorAreaCollection = ClientServerConnection.Instance.FindCollection(GetType(DoorAreaLink), Nothing)
                Catch ex As OperationCanceledException
                    Throw
                Catch ex As Exception
                    RaiseLoggedEvent(sender, "Failed to get Door Area Link Data: " & ex.Message, LOG_TYPE.SYSTEM)
                    doorAreaCollection = Nothing
                End Try

                If doorAreaCollection IsNot Nothing AndAlso doorAreaCollection.DataTable.Rows.Count > 0 Then

                    For Each doorRow As DataRow In doorAreaCollection.DataTable.Rows
                        ' MapDoorAreaData receives the door list itself rather than returning a
                        ' record, so any link data ends up in that list.
                        MapDoorAreaData(sender, doorRow, dbConnToGetNames, lstRecords)
                    Next

                End If
            Else
                bSuccess = False
            End If


        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            bSuccess = False
            RaiseLoggedEvent(sender, "Error in UpdateDoorData: " & GetExceptionText(ex), LOG_TYPE.ERROR)
        Finally
            If dbConnToGetNames IsNot Nothing Then
                If dbConnToGetNames.State = ConnectionState.Open Then dbConnToGetNames.Close()
                dbConnToGetNames.Dispose()
                dbConnToGetNames = Nothing
            End If
        End Try

        If bSuccess Then
            ' Unlike the generic sync, door removal does not check whether the collection was
            ' complete, and it runs even when a name filter was used.
            lsDeleted = GetDeletedRecords(sender, "doors", lstRecords)

            If lsDeleted IsNot Nothing AndAlso lsDeleted.Count > 0 Then
                RaiseDoorsRemoved(sender, lsDeleted)
            End If
        End If
        ' Updates are raised even after a failure, with whatever rows were mapped before the error
        ' occurred.
        If lstRecords.Count > 0 Then
            RaiseDoorsUpdated(sender, lstRecords, Nothing)
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Syncs clearance-to-door links by running one filtered query per clearance, then doing a
    ''' single removal and update pass over the combined results.
    ''' </summary>
    Private Function UpdateGroupsReaders(ByVal sender As Object, ByVal lsGroups As List(Of BaseData)) As Boolean
        Dim bSuccess As Boolean = True 'Set to false in case of error.

        Dim Criteria As String
        Dim lsAllGroupsReaders As New List(Of BaseData)

        For Each objData As BaseData In lsGroups
            ' Builds the filter for one clearance; for example, an external_id of 12 gives
            ' "(ClearanceID = 12)".
            Criteria = "(ClearanceID = " & objData.external_id & ")"
            Dim lsGroupsReaders As New List(Of BaseData)
            RaiseLoggedEvent(sender, "Updating groups readers Groups ID: " & objData.external_id, LOG_TYPE.SYSTEM)
            ' Only the dual mapper is passed, with no update or delete delegates, so the generic
            ' sync just collects records into lsGroupsReaders through the ByRef argument.
            bSuccess = UpdateGenericCCURETable(sender, GetType(ClearanceDoors), _
                                                        "groups_readers", _
                                                        Nothing, Nothing, _
                                                        AddressOf MapGroupsReadersData, _
                                                        Nothing, _
                                                        Nothing, _
                    If(String.IsNullOrWhiteSpace(Criteria), "", Criteria), Nothing, Nothing, Nothing, lsGroupsReaders)

            ' The partial results are added even when this query failed, before the loop exits.
            lsAllGroupsReaders.AddRange(lsGroupsReaders)
            RaiseLoggedEvent(sender, "Added groups readers Groups ID: " & objData.external_id & " Size:" & lsGroupsReaders.Count, LOG_TYPE.SYSTEM)
            ' The first failing clearance stops the loop; the remaining clearances are not
            ' queried, and no removals or updates are raised.
            If bSuccess = False Then
                Exit For
            End If
        Next
        RaiseLoggedEvent(sender, "Groups Readers Query Complete", LOG_TYPE.SYSTEM)

        If bSuccess Then
            ' Deletion is checked once against the records combined from every clearance, so a
            ' link counts as removed only if no queried clearance returned it.
            Dim lsDeleted As List(Of BaseData) = GetDeletedRecords(sender, "groups_readers", lsAllGroupsReaders)

            If lsDeleted.Count > 0 Then
                RaiseGroupsReadersRemoved(sender, lsDeleted)
            End If
            If lsAllGroupsReaders.Count > 0 Then
                RaiseGroupsReadersUpdated(sender, lsAllGroupsReaders)
            End If
        End If
        ' Returns the result of the last clearance queried; with an empty group list, this is True
        ' and nothing is raised.
        Return bSuccess
    End Function

End Class
