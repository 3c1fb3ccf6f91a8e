' Sends badge activity from the local database to CCURE as journal messages, lists UDF external
' IDs, and runs a stored startup import by its ID. AddActivity works out the door, reader and
' direction from the local doors and readers tables. It then maps local external IDs to CCURE
' Personnel, Area and Door objects through ClientServerConnection. For a granted entry it updates
' the cardholder's area occupancy, and it can also pulse the door's AdmitStatus. It then builds
' and sends a Journaling2 message. RunImportByID loads import definitions, can narrow the
' fingerprint query to new rows, and passes the table rows to cStartupImportData.
Imports System.Data.Common
Imports DataManagerBase
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.CrossFire.Common.Core
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports SoftwareHouse.CrossFire.Common.ObjectDefinitions
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.NextGen.Common.LogMessageFormats
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports SoftwareHouse.NextGen.Common.SecurityObjectDefinitions
Imports Ralvaria.DatabaseSync
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging

Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManagerPlugin.SQLImportDataManager
#Region "Declares"


    ''' <summary>
    ''' Holds a CoreDSO together with its EventArgs as one serializable object.
    ''' </summary>
    <Serializable>
    Private Class CC9KSWEvent
        Public Sub New(_dso As SoftwareHouse.CrossFire.Common.DataServiceLayer.CoreDSO, _e As EventArgs)
            Me.dso = _dso
            Me.e = _e
        End Sub
        Public dso As SoftwareHouse.CrossFire.Common.DataServiceLayer.CoreDSO
        Public e As EventArgs
    End Class

    'new boolean to trigger door admit status changes
#End Region

    ''' <summary>
    ''' Returns early with an ACTIVITY_RESULT and sErr set when a lookup fails. A failure in the
    ''' occupancy, door or journal updates only sets sErr, and processing goes on. Once the journal
    ''' is sent, the result is HIT_PROCESSED_SUCCESSFUL.
    ''' </summary>
    Public Overrides Function AddActivity(
            obj As ActivityData,
            sender As Object,
            ByRef sErr As String,
            Optional conn As DbConnection = Nothing,
            Optional trans As DbTransaction = Nothing
        ) As ACTIVITY_RESULT
        RaiseLoggedEvent(sender, "Entering Activity Processing", LOG_TYPE.LOG_DEBUG_EXTENDED)
        Try
            Dim bEntry As Boolean = False
            Dim bMuster As Boolean = False
            Dim sReaderID As String = obj.reader_id
            ' With no door on the activity, the door is taken from the readers row of the scanning
            ' reader. The same connection and transaction as the caller are used.
            If obj.door_id <= 0 Then
                Dim vDoorID As Object = Nothing
                Dim doorIDTable As DataTable = g_dbConn.GetDataTableBySQL("SELECT door_id from readers where id=@id", New List(Of DbParameter)({g_dbConn.NewDbParameter("id", DbType.String, sReaderID)}), conn, trans, sErr)
                If Not doorIDTable Is Nothing AndAlso doorIDTable.Rows.Count > 0 Then
                    vDoorID = doorIDTable.Rows(0)("door_id")
                End If
                obj.door_id = vDoorID
            End If
            bMuster = TypeOf obj Is MusterActivityData
            ' Direction only matters when the zones differ. It is an entry when the door's
            ' zone_2_id equals the end zone. For example, zone_2_id 7 and zone_end_id 7 give an
            ' entry that uses external_entry_reader_id. Muster and verify activities always count
            ' as entries. When start and end zones are equal, bEntry stays False and the original
            ' reader is kept.
            If obj.zone_start_id <> obj.zone_end_id Then
                Dim doors As DataRowCollection = g_dbConn.GetDataRowsBySQL(String.Format("SELECT * from doors where id={0}", obj.door_id), conn, trans, sErr)
                ' A Nothing result means the query itself failed, not that no row matched.
                If doors Is Nothing Then Return ACTIVITY_RESULT.ERASED_RECORD
                If doors.Count <> 1 Then
                    sErr = "failed, door count was not 1"
                    Return ACTIVITY_RESULT.UNKNOWN_CRITICAL_ERROR
                End If
                bEntry = NullToInteger(doors(0)("zone_2_id"), -1) = obj.zone_end_id
                If bEntry OrElse TypeOf obj Is MusterActivityData OrElse TypeOf obj Is VerifyActivityData Then
                    bEntry = True
                    sReaderID = NullToString(doors(0)("external_entry_reader_id"), "")
                Else
                    sReaderID = NullToString(doors(0)("external_exit_reader_id"), "")
                End If
            End If
            ' The reader ID can be empty here when the door row has no external entry or exit
            ' reader.
            If String.IsNullOrEmpty(sReaderID) Then
                sErr = "Invalid reader ID"
                Return ACTIVITY_RESULT.UNKNOWN_CRITICAL_ERROR
            End If
            Dim readers As DataRowCollection = Nothing
            Dim readerTable As DataTable = g_dbConn.GetDataTableBySQL("SELECT * from readers where id=@id", New List(Of DbParameter)({g_dbConn.NewDbParameter("id", DbType.String, sReaderID)}), conn, trans, sErr)
            If Not readerTable Is Nothing Then readers = readerTable.Rows
            If readers Is Nothing Then Return ACTIVITY_RESULT.ERASED_RECORD
            If readers.Count <> 1 Then
                sErr = "Badge Activity reader not found."
                Return ACTIVITY_RESULT.UNKNOWN_CRITICAL_ERROR
            End If
            Dim bNoUser As Boolean = False
            ' An empty user external_id means the badge has no local user. No Personnel lookup is
            ' made, and the journal is sent as CardRejected with reason UnknownCard.
            Dim sUserExternalID As String = g_dbConn.GetFieldFromID(obj.user_id, "users", "external_id", , conn, trans)
            If String.IsNullOrEmpty(sUserExternalID) Then bNoUser = True
            Dim sZoneEndExternalID As String = g_dbConn.GetFieldFromID(obj.zone_end_id, "zones", "external_id", , conn, trans)
            Dim sDoorExternalID As String = g_dbConn.GetFieldFromID(obj.door_id, "doors", "external_id", , conn, trans)
            If String.IsNullOrEmpty(sDoorExternalID) Then
                sErr = "Scanned Door is not from CCURE"
                Return ACTIVITY_RESULT.UNKNOWN_CRITICAL_ERROR
            End If

            Dim vUser As Object = Nothing

            If Not bNoUser Then
                sUserExternalID = RemoveDMPrefix(sUserExternalID)
                ' CInt needs the prefix-free external_id to be numeric. A non-numeric value throws
                ' and ends in the general catch as UNKNOWN_NON_CRITICAL_ERROR. FindObject returns
                ' a ServerResult instead of the object on failure, and that result is converted
                ' and returned.
                vUser = ClientServerConnection.Instance.FindObject(GetType(Personnel), "ObjectID=?", CInt(sUserExternalID))
                If TypeOf (vUser) Is ServerResult Then
                    Dim itemresult As ServerResult = CType(vUser, ServerResult)
                    Dim item_result As ACTIVITY_RESULT = ProcessCCUREServerResult(itemresult, sErr)
                    sErr = "Error in retrieving user object from CCURE: " & sErr
                    Return item_result
                End If
            End If

            ' An end-zone external_id without this manager's prefix did not come from CCURE.
            ' Blanking it skips the Area lookup, so occupancy is saved without an AreaKey.
            If Not String.IsNullOrEmpty(GetExternalIDPrefix) AndAlso Not sZoneEndExternalID.StartsWith(GetExternalIDPrefix) Then
                sZoneEndExternalID = ""
            End If

            Dim vZoneEnd As Object = Nothing
            If Not String.IsNullOrEmpty(sZoneEndExternalID) Then
                sZoneEndExternalID = RemoveDMPrefix(sZoneEndExternalID)
                ' Same ServerResult check as for the user: any failure to find the Area ends the
                ' activity with the converted result.
                vZoneEnd = ClientServerConnection.Instance.FindObject(GetType(Area), "ObjectID=?", CInt(sZoneEndExternalID))
                If TypeOf (vZoneEnd) Is ServerResult Then
                    Dim itemresultZoneEnd As ServerResult = CType(vZoneEnd, ServerResult)
                    Dim item_result_Zone_End As ACTIVITY_RESULT = ProcessCCUREServerResult(itemresultZoneEnd, sErr)
                    sErr = "Error in retrieving area object from CCURE: " & sErr
                    Return item_result_Zone_End
                End If
            End If
            If Not String.IsNullOrEmpty(sDoorExternalID) Then
                sDoorExternalID = RemoveDMPrefix(sDoorExternalID)
            End If
            ' sDoorExternalID is known to be non-empty here, so the Door lookup always runs.
            Dim vDoor As Object = ClientServerConnection.Instance.FindObject(GetType(Door), "ObjectID=?", CInt(sDoorExternalID))
            If TypeOf (vDoor) Is ServerResult Then
                Dim itemresultDoor As ServerResult = CType(vDoor, ServerResult)
                Dim item_result_Door As ACTIVITY_RESULT = ProcessCCUREServerResult(itemresultDoor, sErr)
                sErr = "Error in retrieving door object from CCURE: " & sErr
                Return item_result_Door
            End If

            Dim j As Journaling2 = Nothing
            ' Only a granted activity with a known user counts as an admit. The Personnel object
            ' gets the end area's key and the activity time, and is then persisted.
            If obj.entry_granted And bNoUser = False Then

                j = New Journaling2(GetType(CardAdmitted))
                j.MessageType = "CardAdmitted"
                Dim CrossfireArea As String = ""
                If Not vZoneEnd Is Nothing Then
                    vUser.AreaKey = vZoneEnd.ObjectKey
                    CrossfireArea = vZoneEnd.ObjectKey.ToString
                End If
                vUser.AreaAccessTime = obj.timestamp
                Dim itemresultUser As ServerResult = ClientServerConnection.Instance.PersistObject(vUser)
                Dim item_result_user As ACTIVITY_RESULT = ProcessCCUREServerResult(itemresultUser, sErr)
                ' A failed occupancy update is kept in sErr, but the journal is still built and
                ' sent.
                If item_result_user <> ACTIVITY_RESULT.HIT_PROCESSED_SUCCESSFUL Then
                    sErr = "Error in updating user occupancy in CCURE: " & sErr
                Else
                    RaiseLoggedEvent(sender, "Area Occupancy Updated for user: " + obj.user_name + ", id-" & obj.user_id & ", XPE Area ID- " & sZoneEndExternalID + ", CCURE Area- " + CrossfireArea, LOG_TYPE.LOG_DEBUG_EXTENDED)
                End If

            Else

                ' Rejected activities and unknown badges both land here, and occupancy is left
                ' unchanged.
                j = New Journaling2(GetType(CardRejected))
                j.MessageType = "CardRejected"
                RaiseLoggedEvent(sender, "Area Occupancy not updated for user: " + obj.user_name + ", id-" & obj.user_id & ", " + j.MessageType, LOG_TYPE.LOG_DEBUG_EXTENDED)

            End If

            j.PartitionIDRule = JournalPartitionRule.ServerPartition
            ' Both journal time fields get the local wall-clock time with an unspecified kind. For
            ' example, 14:00 UTC on a UTC-5 machine is stored as 09:00, with offset -300.
            Dim dtLocal As DateTime = obj.timestamp.ToLocalTime
            dtLocal = DateTime.SpecifyKind(dtLocal, DateTimeKind.Unspecified)
            j.MessageUTC = dtLocal
            j.ServerUTC = dtLocal
            ' The offset is in minutes and keeps its sign. For example, UTC-5 gives -300 and
            ' UTC+5 gives 300.
            j.MessageLocaleOffset = TimeZoneInfo.Local.GetUtcOffset(DateTime.Now).TotalMinutes
            ' vUser is Nothing only for unknown badges, so the badge number alone names them.
            If Not vUser Is Nothing Then
                j.PrimaryObject = vUser
                j.PrimaryObjectName = vUser.Property("Name") & " (CardNumber: " & obj.badge_no & ")" & IIf(bMuster, " for MUSTER ", "")
            Else
                j.PrimaryObjectName = "Unknown Badge: " & obj.badge_no & IIf(bMuster, " for MUSTER ", "")
            End If

            If Not vDoor Is Nothing Then

                ' AdmitStatus follows entry_granted (Entry or Exit), not the direction worked out
                ' above. Writing None first means the second write is always a change, even when
                ' the door already holds that status. A failed step only sets sErr.
                If m_bTriggerDoorAdmitStatusChanges Then
                    Dim scannedDoor As Door = vDoor
                    ' UpdateObject sets AdmitStatus attribute to 0(None), for triggering the JCON action
                    If obj.entry_granted Then
                        scannedDoor.AdmitStatus = DoorAdmitStatus.Entry
                    Else
                        scannedDoor.AdmitStatus = DoorAdmitStatus.[Exit]
                    End If
                    '1st step in updating door admit status, UpdateObject sets AdmitStatus attribute to 0(None)
                    Dim itemresultDoor As ServerResult = ClientServerConnection.Instance.UpdateObject(scannedDoor.ObjectKey, {"AdmitStatus"}, {DoorAdmitStatus.None})
                    Dim item_result_Door As ACTIVITY_RESULT = ProcessCCUREServerResult(itemresultDoor, sErr)
                    If item_result_Door <> ACTIVITY_RESULT.HIT_PROCESSED_SUCCESSFUL Then
                        sErr = "Error in updating door admit status in CCURE: " & sErr
                    End If
                    '2nd step in updating door admit status,UpdateObject sets AdmitStatus attribute to the actual admit status as per the activity result
                    itemresultDoor = ClientServerConnection.Instance.UpdateObject(scannedDoor.ObjectKey, {"AdmitStatus"}, {scannedDoor.AdmitStatus})
                    item_result_Door = ProcessCCUREServerResult(itemresultDoor, sErr)
                    If item_result_Door <> ACTIVITY_RESULT.HIT_PROCESSED_SUCCESSFUL Then
                        sErr = "Error in updating door admit status in CCURE: " & sErr
                    Else
                        RaiseLoggedEvent(sender, "Door Admit Status Updated for door: " + scannedDoor.Name + ", XPE Door ID- " & sDoorExternalID, LOG_TYPE.LOG_DEBUG_EXTENDED)
                    End If
                End If

                ' The door is the journal's secondary object whether or not its admit status was
                ' updated.
                j.SecondaryObject = DirectCast(vDoor, DataServiceObject)
                j.SecondaryObjectName = vDoor.Property("Name")
            End If

            j.ApplicationServer = CoreEnvironment.MachineName
            ' Direction comes from bEntry, so activities whose start and end zones match are
            ' always journaled as OutDirection.
            If bEntry Then
                j.AddMessageItem("Direction", "InDirection")
            Else
                j.AddMessageItem("Direction", "OutDirection")
            End If

            ' The Area tag is added only for granted activities whose end zone resolved to a CCURE
            ' Area.
            If Not vZoneEnd Is Nothing AndAlso obj.entry_granted Then
                j.AddXmlTag("Area")
                j.AddObject(vZoneEnd.Property("GUID"), vZoneEnd.Property("Name"))
            End If

            If obj.entry_granted Then

                ' The state and admit codes are fixed values paired with the Admit and Reject
                ' names.
                j.SetMessageCode("StateCode", "Admit", 1835010)
                j.SetMessageCode("AdmitCode", "Admit", 0)

            Else
                j.SetMessageCode("StateCode", "Reject", 1900546)
                Dim sNotes As String = obj.notes
                If sNotes Is Nothing Then
                    sNotes = ""
                End If
                ' Reject reasons are matched on the upper-cased notes, and the first matching
                ' branch wins. "Access denied: expired" gives Clearance, because the ACCESS DENIED
                ' test comes first. "Deny Antipassback" skips the first branch and reaches
                ' AreaLockout. Notes that match nothing, including empty notes, give Clearance.
                Dim sReason As String = "UnknownCard"
                'if Reader not found, then reason should be Unknown card
                If bNoUser Then
                    sReason = "UnknownCard"
                ElseIf (sNotes.ToUpper.StartsWith("DENY") AndAlso Not sNotes.ToUpper.Contains("DENY ANTIPASSBACK")) OrElse sNotes.ToUpper.StartsWith("ACCESS DENIED") Then
                    sReason = "Clearance"
                ElseIf sNotes.ToUpper.Contains("EXPIRED") Then
                    sReason = "Expired"
                ElseIf sNotes.ToUpper.Contains("DISABLED") Then
                    sReason = "Disabled"
                ElseIf sNotes.ToUpper.Contains("LOST") Then
                    sReason = "Lost"
                ElseIf sNotes.ToUpper.Contains("INACTIVE") Then
                    sReason = "NotActivited"
                ElseIf sNotes.ToUpper.Contains("NOT ACTIVE YET") Then
                    sReason = "NotActivited"
                ElseIf sNotes.ToUpper.Contains("NOT AT THIS TIME") Then
                    sReason = "NotTime"
                ElseIf sNotes.ToUpper.Contains("DENY ANTIPASSBACK") Then
                    sReason = "AreaLockout"
                ElseIf sNotes.ToUpper.Contains("INVALID FACILITY CODE") Then
                    sReason = "FacilityCode"
                Else
                    sReason = "Clearance"
                End If
                j.SetMessageCode("RejectCode", sReason, 0)
            End If
            ' With the CHUID option on, the raw badge number is added as an XML message item.
            If m_bUseCHUIDBadge Then j.AddMessageItem("<CHUID><Card>" & obj.badge_no & "</Card></CHUID>")
            RaiseLoggedEvent(sender, "Activity Sent" & vbNewLine & "Badge #:" & obj.badge_no & vbNewLine & "Reader_id = " & sReaderID & vbNewLine & "Direction = " & IIf(bEntry, "Entry", "Exit") & vbNewLine & "User_id = " & obj.user_id & vbNewLine & "Start Zone = " & obj.zone_start_id & vbNewLine & "End Zone = " & obj.zone_end_id & vbNewLine & "External_id = " & obj.external_id, LOG_TYPE.LOG_INFORMATION)

            ' The send result only feeds sErr; it does not change the value returned.
            Dim itemresultJournal = j.Send()
            Dim item_result_Journal As ACTIVITY_RESULT = ProcessCCUREServerResult(itemresultJournal, sErr)

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            RaiseLoggedEvent(sender, "Error adding activity: " & ex.Message, LOG_TYPE.LOG_ERROR)
            Return ACTIVITY_RESULT.UNKNOWN_NON_CRITICAL_ERROR
        End Try


        Return ACTIVITY_RESULT.HIT_PROCESSED_SUCCESSFUL
    End Function

    ''' <summary>
    ''' Only the UDFS list has fields. Any other list value returns an empty list.
    ''' </summary>
    Public Overrides Function GetTableDataFields(iList As modDataManagerEnums.LISTS) As List(Of String)
        Dim sErr As String = ""

        Dim items As New List(Of String)
        Select Case iList
            Case modDataManagerEnums.LISTS.UDFS
                Try
                    ' Only UDFs that are not deleted and have a non-empty external_id are
                    ' returned. A failed query logs the error and returns the list empty.
                    Dim udfs As DataTable = g_dbConn.GetDataTableBySQL("SELECT external_id FROM udfs WHERE deleted_at IS NULL AND external_id IS NOT NULL AND external_id <> '' ", Nothing, Nothing, sErr)
                    If Not udfs Is Nothing Then
                        For Each udf As DataRow In udfs.Rows
                            items.Add(NullToString(udf.Item("external_id"), ""))
                        Next
                    Else
                        RaiseLoggedEvent(Me, "Failed to get UDFs for Table Data Field: " & sErr, Logging.LOG_TYPE.LOG_ERROR)
                    End If
                Catch ex As OperationCanceledException
                    Throw ex
                Catch ex As Exception
                    RaiseLoggedEvent(Me, "Failed to get UDFS for Table Data Field: " & ex.Message, Logging.LOG_TYPE.LOG_ERROR)
                End Try

        End Select
        Return items
    End Function

#Region "Import"

    ''' <summary>
    ''' Runs full import
    ''' </summary>
    ''' <remarks>Run import by selected ID, not a perfect replication of standard SQL Import, since database layer is not running for this seciton</remarks>
    Protected Function RunImportByID(sender As Object, iID As Integer, bPartial As Boolean) As Boolean
        ' IDs 0 and -1 are treated as "no import selected" and return False before any query.
        Dim bImportResult As Boolean = False
        If iID = 0 OrElse iID = -1 Then
            RaiseLoggedEvent(sender, "Import Not Found.  ID: " & iID & Now.ToLongTimeString, LOG_TYPE.LOG_ERROR)
            Return False
        End If
        Dim conn As DbConnection = g_dbConn.CreateDbConnection()
        Dim [imports] As DataRowCollection = Nothing
        Dim importTable As DataTable = g_dbConn.GetDataTableBySQL("SELECT * from startup_import_databases WHERE id=@id", New List(Of DbParameter)({g_dbConn.NewDbParameter("id", DbType.Int32, iID)}), conn)
        If importTable Is Nothing OrElse importTable.Rows.Count = 0 Then
            RaiseLoggedEvent(sender, "Import Not Found. ID: " & iID & Now.ToLongTimeString, LOG_TYPE.LOG_ERROR)
            Return False
        End If
        [imports] = importTable.Rows
        ' The import ID is taken from the row just read, not from the caller's argument.
        Dim import_tables As DataRowCollection = g_dbConn.GetDataRowsBySQL("SELECT * from startup_import_tables where startup_import_id=" & [imports](0)("id"))
        ' Log events from the import object are forwarded through this manager's RaiseLoggedEvent.
        Dim sdi As New cStartupImportData([imports](0)("connection_type"), [imports](0)("connection_string"), g_dbConn)
        AddHandler sdi.LoggedEvent, AddressOf RaiseLoggedEvent
        If Not import_tables Is Nothing AndAlso import_tables.Count > 0 Then
            ' A partial import changes only the fingerprints mapping. It fetches rows whose cardId
            ' is above the highest local external_id, or that changed after the newest local
            ' created_at. With no local fingerprints, the maximum ID falls back to -1.
            If bPartial Then
                For Each mdr As DataRow In import_tables
                    If NullToString(mdr("table_name"), "").ToLower = "fingerprints" Then
                        Dim sSelectstatement As String = "SELECT MAX(external_id) external_id, MAX(created_at) as created_at FROM fingerprints WHERE external_id IS NOT NULL"
                        Dim sel As DataTable = g_dbConn.GetDataTableBySQL(sSelectstatement)
                        If Not sel Is Nothing AndAlso sel.Rows.Count > 0 Then
                            Dim dtDefault As DateTime = NullToDate(sel.Rows(0).Item("created_at")).ToLocalTime
                            Dim iMaxCardID As Integer = NullToInteger(sel.Rows(0).Item("external_id"), -1)
                            Dim sImportSql As String = mdr("import_sql")
                            ' The filter is appended to import_sql, so that SQL must not
                            ' already end in a WHERE clause. For example, max 1200 gives
                            ' "WHERE cardId > 1200 OR lastUpdate > CAST('<date> <time>' as
                            ' DATETIME)". The date text is yyyy-MM-dd HH:mm:ss, whatever the culture.
                            sImportSql += " WHERE cardId > " & iMaxCardID & " OR lastUpdate > CAST('" & dtDefault.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' as DATETIME) "
                            ' The change is made on the DataRow inside import_tables, so the
                            ' import below runs the narrowed SQL.
                            mdr("import_sql") = sImportSql
                        End If
                        ' Only the first fingerprints mapping is narrowed.
                        Exit For
                    End If
                Next
            End If
            sdi.DataRowMappings = import_tables
            sdi.Enabled = True 'run imports always, as setting is irrelevant to this code.
            bImportResult = sdi.RunFullImport(sender)
            If bImportResult Then RaiseLoggedEvent(sender, "Import Success", LOG_TYPE.LOG_GOOD) Else RaiseLoggedEvent(sender, "Import Failed", LOG_TYPE.LOG_ERROR)
        Else
            ' With no table mappings, the import is not run and the result is False.
            bImportResult = False
        End If
        Return bImportResult
    End Function

#End Region

End Class
