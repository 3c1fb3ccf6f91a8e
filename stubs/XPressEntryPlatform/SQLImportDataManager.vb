' Stands in for the program's platform assembly: the plug-in's base class (SQLImportDataManagerPlugin), which stores raised records as the hosting program does.
Imports System.Data.Common
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities

Namespace SQLImportDataManagerPlugin

    Public Class SQLImportDataManager
        Inherits cBaseDataManager

        Public Delegate Function DelegateGetExtraUDFs(sender As Object, ByRef sErr As String) As List(Of BaseData)

        Public Event LoggedEvent(sender As Object, sMessage As String, eLogType As LOG_TYPE)
        Public Event RecordsStored(sender As Object, sTable As String, lst As List(Of BaseData), bRemoved As Boolean)
        Public Event TableStateChanged(sender As Object, sKey As String, oValue As Object)

        Protected g_dbConn As cDb
        Protected m_htSettings As Hashtable
        Protected m_bPullOccupancy As Boolean
        Protected m_bActivitiesFromDM As Boolean
        Protected m_bEnableMSMQ As Boolean
        Protected m_oUDFLock As New Object
        Protected m_htUDFs As New Hashtable

        Private m_sExternalIDPrefix As String = ""
        Private m_qMessages As New Queue(Of String)

        Private Shared ReadOnly s_htTables As New Dictionary(Of Type, String) From {
            {GetType(UserData), "users"}, {GetType(UserLastZoneData), "users"}, {GetType(BadgeData), "badges"},
            {GetType(PictureData), "pictures"}, {GetType(CompanyData), "companies"}, {GetType(GroupData), "groups"},
            {GetType(GroupUserData), "groups_users"}, {GetType(GroupZoneData), "groups_zones"},
            {GetType(GroupReaderData), "groups_readers"}, {GetType(ZoneData), "zones"}, {GetType(TimezoneData), "timezones"},
            {GetType(TimezoneIntervalData), "timezone_intervals"}, {GetType(UDFData), "udfs"}, {GetType(DoorData), "doors"},
            {GetType(ReaderData), "readers"}}

#Region "Overridable"

        Public Overridable Function GetDataManagerType() As modDataManagerEnums.DATAMANAGER_TYPE
            Return modDataManagerEnums.DATAMANAGER_TYPE.API_DATA_MANAGER
        End Function

        Public Overridable Sub SetSettings(ByVal ht As Hashtable, ByVal dbConn As cDb)
            m_htSettings = ht
            g_dbConn = dbConn
            m_bActivitiesFromDM = NullToBool(ht("pull_data_manager_activities"), False)
            m_bEnableMSMQ = NullToBool(ht("enable_msmq"), False)
            m_sExternalIDPrefix = NullToString(ht("external_id_prefix"), "")
            LoadUDFs(Nothing, Nothing, "")
        End Sub

        Public Overridable Function ShowSettingsForm() As System.Windows.Forms.DialogResult
            Return System.Windows.Forms.DialogResult.None
        End Function

        Public Overridable Function GetStatus(sender As Object, ByRef sErr As String) As Boolean
            Return True
        End Function

        Public Overridable Function UpdateActivities(ByVal sender As Object) As Boolean
            Return True
        End Function

        Public Overridable Function UpdatePartialTables(ByVal sender As Object) As Boolean
            Return True
        End Function

        Public Overridable Function UpdateTables(sender As Object) As Boolean
            Return True
        End Function

        Public Overridable Function UpdateOccupancy(ByVal sender As Object) As Boolean
            Return True
        End Function

        Public Overridable Sub StartWatchingTables()
        End Sub

        Public Overridable Sub StopWatchingTables()
        End Sub

        Public Overridable Function ProcessMessageQueueSoftwareEventList(ByVal obj As Object, ByRef lst As List(Of BaseData), ByVal conn As DbConnection, ByVal trans As DbTransaction, ByRef sErr As String) As Boolean
            Return True
        End Function

        Protected Overridable Function PostProcessMessageQueueEvents(ByRef lstData As List(Of BaseData)) As Boolean
            Return True
        End Function

        Public Overridable Function AddActivity(obj As ActivityData, sender As Object, ByRef sErr As String, Optional conn As DbConnection = Nothing, Optional trans As DbTransaction = Nothing) As ACTIVITY_RESULT
            sErr = "This data manager sends no activities"
            Return ACTIVITY_RESULT.UNKNOWN_NON_CRITICAL_ERROR
        End Function

        Public Overridable Function GetTableDataFields(iList As modDataManagerEnums.LISTS) As List(Of String)
            Return New List(Of String)
        End Function

#End Region

#Region "Settings and events"

        Protected Function GetExternalIDPrefix() As String
            Return m_sExternalIDPrefix
        End Function

        Protected Function RemoveDMPrefix(s As String) As String
            If s IsNot Nothing AndAlso m_sExternalIDPrefix <> "" AndAlso s.StartsWith(m_sExternalIDPrefix) Then Return s.Substring(m_sExternalIDPrefix.Length)
            Return s
        End Function

        Protected Sub RaiseLoggedEvent(sender As Object, sMessage As String, eLogType As LOG_TYPE)
            RaiseEvent LoggedEvent(sender, sMessage, eLogType)
        End Sub

        ' Keeps the value in the settings and hands it to the host to persist.
        Protected Sub RaiseTableStateChangedFromDataManager(sender As Object, sKey As String, oValue As Object)
            m_htSettings(sKey) = oValue
            RaiseEvent TableStateChanged(sender, sKey, oValue)
        End Sub

        ' Sets the field sField of obj (of type t) from its text.
        Protected Sub SetUserCustomField(t As Type, obj As Object, sField As String, sValue As String)
            Dim fi As FieldInfo = t.GetField(sField, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If fi Is Nothing Then Throw New ArgumentException("No field " & sField & " in " & t.Name)
            fi.SetValue(obj, CTypeDynamic(sValue, fi.FieldType))
        End Sub

#End Region

#Region "Storing raised records"

        Private Shared Function TableOf(o As BaseData) As String
            If TypeOf o Is ActivityData Then Return "badge_activities"
            Return s_htTables(o.GetType)
        End Function

        ' Stores each record in sTable (Nothing: its type's table), then raises RecordsStored.
        Private Function StoreRecords(sender As Object, sTable As String, lst As List(Of BaseData), bRemoved As Boolean, ByRef sErr As String, Optional conn As DbConnection = Nothing) As Boolean
            If lst Is Nothing OrElse lst.Count = 0 Then Return True
            Dim bOK As Boolean = True
            Dim c As DbConnection = Nothing
            Try
                c = If(conn, g_dbConn.CreateDbConnection())
                If c.State <> ConnectionState.Open Then c.Open()
                For Each o As BaseData In lst
                    Try
                        StoreRecord(c, If(sTable, TableOf(o)), o, bRemoved)
                    Catch ex As Exception
                        bOK = False
                        sErr = "Storing " & If(sTable, TableOf(o)) & " " & o.external_id & ": " & GetExceptionText(ex, 25)
                        RaiseLoggedEvent(sender, sErr, LOG_TYPE.LOG_ERROR)
                    End Try
                Next
            Catch ex As Exception
                sErr = GetExceptionText(ex, 25)
                RaiseLoggedEvent(sender, "Storing " & sTable & ": " & sErr, LOG_TYPE.LOG_ERROR)
                Return False
            Finally
                If conn Is Nothing AndAlso c IsNot Nothing Then c.Dispose()
            End Try
            If sTable IsNot Nothing Then
                RaiseEvent RecordsStored(sender, sTable, lst, bRemoved)
            Else
                For Each g In lst.GroupBy(Function(o) New With {Key .t = TableOf(o), Key .r = o.deleted_at.HasValue})
                    RaiseEvent RecordsStored(sender, g.Key.t, g.ToList, g.Key.r)
                Next
            End If
            Return bOK
        End Function

        Private Function StoreRecords(sender As Object, sTable As String, lst As List(Of BaseData), Optional bRemoved As Boolean = False, Optional conn As DbConnection = Nothing) As Boolean
            Return StoreRecords(sender, sTable, lst, bRemoved, "", conn)
        End Function

        Private Sub StoreRecord(c As DbConnection, sTable As String, o As BaseData, bRemoved As Boolean)
            If TypeOf o Is UserLastZoneData Then
                Dim z As UserLastZoneData = o
                Execute(c, "UPDATE users SET current_zone_id = @p0, current_zone_timestamp = @p1, last_seen_timestamp = @p2, updated_at = NOW() WHERE external_id = @p3",
                        z.current_zone_id, z.current_zone_timestamp, z.last_seen_timestamp, z.external_id)
                Return
            End If
            If bRemoved OrElse o.deleted_at.HasValue Then
                If Not o.deleted_at.HasValue Then o.deleted_at = Now.ToUniversalTime()
                Execute(c, $"UPDATE `{sTable}` SET deleted_at = @p0, updated_at = NOW() WHERE external_id = @p1 OR id = @p2", o.deleted_at, o.external_id, o.id)
                Return
            End If
            Dim ht As New Dictionary(Of String, Object)
            For Each fi As FieldInfo In o.GetType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                ht(fi.Name) = fi.GetValue(o)
            Next
            o.id = StoreRow(c, sTable, ht, o.id)
            If TypeOf o Is UserData Then
                For Each key As Object In CType(o, UserData).htCustomFields.Keys
                    Execute(c, "INSERT INTO udf_values (user_id, udf_id, value) VALUES (@p0, @p1, @p2) ON DUPLICATE KEY UPDATE value = @p2",
                            o.id, CInt(key), CType(o, UserData).htCustomFields(key))
                Next
            ElseIf TypeOf o Is DoorData Then
                Dim d As DoorData = o
                Execute(c, "UPDATE readers SET door_id = @p0 WHERE id IN (@p1, @p2)", d.id, d.external_entry_reader_id, d.external_exit_reader_id)
            End If
            For Each dep As BaseDataDependency In o.lstDependencies
                Dim fi As FieldInfo = dep.objDependent.GetType.GetField(dep.sFieldName)
                If fi Is Nothing Then Continue For
                Dim v As Object = If(String.IsNullOrEmpty(dep.sOwnerField), o.id, o.GetType.GetField(dep.sOwnerField).GetValue(o))
                fi.SetValue(dep.objDependent, CTypeDynamic(v, fi.FieldType))
                If dep.objDependent.id > 0 Then
                    Execute(c, $"UPDATE `{TableOf(dep.objDependent)}` SET `{dep.sFieldName}` = @p0 WHERE id = @p1", v, dep.objDependent.id)
                End If
            Next
        End Sub

        Protected Sub RaiseActivitiesAdded(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "badge_activities", lst)
        End Sub

        ' Sets the current zone of each user; with bOnlyNewer only where the stored zone time is older.
        Protected Sub RaiseUsersLastZoneUpdated(sender As Object, lst As List(Of BaseData), bOnlyNewer As Boolean)
            If bOnlyNewer Then
                lst = lst.Where(Function(o) CType(o, UserLastZoneData).current_zone_timestamp.HasValue AndAlso
                    NullToDate(g_dbConn.GetFieldFromField(o.external_id, "users", "current_zone_timestamp", Nothing)) < CType(o, UserLastZoneData).current_zone_timestamp.Value).ToList
            End If
            StoreRecords(sender, "users", lst)
        End Sub

        ' Stores each record in its type's table.
        Protected Sub RaiseMessageQueueDataChanged(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, Nothing, lst)
        End Sub

        Protected Sub RaiseUsersUpdated(sender As Object, lst As List(Of BaseData), Optional conn As DbConnection = Nothing)
            StoreRecords(sender, "users", lst, False, conn)
        End Sub

        Protected Sub RaiseUsersRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "users", lst, True)
        End Sub

        Protected Sub RaisePicturesUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "pictures", lst)
        End Sub

        Protected Sub RaiseDoorsUpdated(sender As Object, lst As List(Of BaseData), Optional conn As DbConnection = Nothing)
            StoreRecords(sender, "doors", lst, False, conn)
        End Sub

        Protected Sub RaiseDoorsRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "doors", lst, True)
        End Sub

        Protected Sub RaiseBadgesUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "badges", lst)
        End Sub

        Protected Sub RaiseBadgesRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "badges", lst, True)
        End Sub

        Protected Sub RaiseGroupsUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "groups", lst)
        End Sub

        Protected Sub RaiseGroupsRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "groups", lst, True)
        End Sub

        Protected Sub RaiseZonesUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "zones", lst)
        End Sub

        Protected Sub RaiseZonesRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "zones", lst, True)
        End Sub

        Protected Sub RaiseReadersUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "readers", lst)
        End Sub

        Protected Sub RaiseReadersRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "readers", lst, True)
        End Sub

        Protected Sub RaiseTimezonesUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "timezones", lst)
        End Sub

        Protected Sub RaiseTimezonesRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "timezones", lst, True)
        End Sub

        Protected Sub RaiseTimezoneIntervalsUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "timezone_intervals", lst)
        End Sub

        Protected Sub RaiseTimezoneIntervalsRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "timezone_intervals", lst, True)
        End Sub

        Protected Sub RaiseGroupsZonesUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "groups_zones", lst)
        End Sub

        Protected Sub RaiseGroupsZonesRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "groups_zones", lst, True)
        End Sub

        Protected Sub RaiseGroupsReadersUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "groups_readers", lst)
        End Sub

        Protected Sub RaiseGroupsReadersRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "groups_readers", lst, True)
        End Sub

        Protected Sub RaiseCompaniesUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "companies", lst)
        End Sub

        Protected Sub RaiseCompaniesRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "companies", lst, True)
        End Sub

        Protected Sub RaiseGroupsUsersUpdated(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "groups_users", lst)
        End Sub

        Protected Sub RaiseGroupsUsersRemoved(sender As Object, lst As List(Of BaseData))
            StoreRecords(sender, "groups_users", lst, True)
        End Sub

#End Region

#Region "Lookups"

        ' The live rows of sTable (with bWithPrefix: those carrying this data manager's prefix) whose
        ' external_id is not among lstCurrent, with deleted_at set to now. Nothing on error.
        Protected Function GetDeletedRecords(sender As Object, sTable As String, lstCurrent As List(Of BaseData), Optional bWithPrefix As Boolean = True, Optional conn As DbConnection = Nothing) As List(Of BaseData)
            Dim sErr As String = ""
            Dim sPrefix As String = m_sExternalIDPrefix.Replace("\", "\\").Replace("%", "\%").Replace("_", "\_") & "%"
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL($"SELECT id, external_id FROM `{sTable}` WHERE deleted_at IS NULL AND external_id IS NOT NULL" & If(bWithPrefix, " AND external_id LIKE @prefix", ""),
                New List(Of DbParameter)({g_dbConn.NewDbParameter("prefix", DbType.String, sPrefix)}), conn, Nothing, sErr)
            If dt Is Nothing Then
                RaiseLoggedEvent(sender, "Reading " & sTable & " for deleted records: " & sErr, LOG_TYPE.LOG_ERROR)
                Return Nothing
            End If
            Dim current As New HashSet(Of String)(lstCurrent.Where(Function(o) o IsNot Nothing AndAlso o.external_id IsNot Nothing).Select(Function(o) o.external_id))
            Dim lst As New List(Of BaseData)
            For Each r As DataRow In dt.Rows
                If Not current.Contains(CStr(r("external_id"))) Then
                    lst.Add(New BaseData With {.id = CInt(r("id")), .external_id = CStr(r("external_id")), .deleted_at = Now.ToUniversalTime()})
                End If
            Next
            Return lst
        End Function

        ' sKeyField → id of the rows of sTable; deleted rows only with bIncludeDeleted.
        Protected Function GetTableMappingsIntoHashTable(sender As Object, sTable As String, sKeyField As String, bIncludeDeleted As Boolean, conn As DbConnection, trans As DbTransaction) As Hashtable
            Dim ht As New Hashtable
            Dim sErr As String = ""
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL($"SELECT id, `{sKeyField}` FROM `{sTable}` WHERE `{sKeyField}` IS NOT NULL" & If(bIncludeDeleted, "", " AND deleted_at IS NULL"), conn, trans, sErr)
            If dt Is Nothing Then
                RaiseLoggedEvent(sender, "Reading " & sTable & ": " & sErr, LOG_TYPE.LOG_ERROR)
                Return ht
            End If
            For Each r As DataRow In dt.Rows
                ht(r(1).ToString) = CInt(r("id"))
            Next
            Return ht
        End Function

        ' Stores the named UDFs and those fnExtra gives, then fills m_htUDFs with external_id → id.
        Protected Function UpdateUDFs(sender As Object, ByRef sErr As String, lstNames As List(Of String), conn As DbConnection, trans As DbTransaction, fnExtra As DelegateGetExtraUDFs) As Boolean
            Dim lst As New List(Of BaseData)
            For Each s As String In lstNames
                lst.Add(New UDFData With {.external_id = s, .name = s})
            Next
            If fnExtra IsNot Nothing Then
                Dim lstExtra As List(Of BaseData) = fnExtra(sender, sErr)
                If lstExtra IsNot Nothing Then lst.AddRange(lstExtra)
            End If
            Return StoreRecords(sender, "udfs", lst, False, sErr, conn) AndAlso LoadUDFs(conn, trans, sErr)
        End Function

        ' Fills m_htUDFs with the stored UDFs' external_id → id.
        Private Function LoadUDFs(conn As DbConnection, trans As DbTransaction, ByRef sErr As String) As Boolean
            Dim dt As DataTable = g_dbConn.GetDataTableBySQL("SELECT id, external_id FROM udfs WHERE deleted_at IS NULL AND external_id IS NOT NULL", conn, trans, sErr)
            If dt Is Nothing Then Return False
            SyncLock m_oUDFLock
                m_htUDFs.Clear()
                For Each r As DataRow In dt.Rows
                    m_htUDFs(CStr(r("external_id"))) = CInt(r("id"))
                Next
            End SyncLock
            Return True
        End Function

#End Region

#Region "Message queue"

        ' The Windows message queue can't be had here: events are serialized (BinaryFormatter, Base64) into an in-process queue.
        Protected Function InsertSoftwareEventObjectIntoMessageQueue(obj As Object, ByRef sErr As String) As Boolean
            Try
                Using ms As New MemoryStream
                    Dim bf As New BinaryFormatter
                    bf.Serialize(ms, obj)
                    SyncLock m_qMessages
                        m_qMessages.Enqueue(Convert.ToBase64String(ms.ToArray))
                    End SyncLock
                End Using
                Return True
            Catch ex As Exception
                sErr = GetExceptionText(ex, 25)
                Return False
            End Try
        End Function

        Protected Function DeserializeSoftwareEventObject(s As String) As Object
            Using ms As New MemoryStream(Convert.FromBase64String(s))
                Dim bf As New BinaryFormatter
                Return bf.Deserialize(ms)
            End Using
        End Function

        ' Drains the queue into one list of records, post-processes it and stores it. False if any message or the post-processing failed.
        Public Function ProcessMessageQueue(sender As Object) As Boolean
            Dim bOK As Boolean = True
            Dim lst As New List(Of BaseData)
            Dim conn As DbConnection = Nothing
            Try
                conn = g_dbConn.CreateDbConnection()
                conn.Open()
                Do
                    Dim s As String
                    SyncLock m_qMessages
                        If m_qMessages.Count = 0 Then Exit Do
                        s = m_qMessages.Dequeue()
                    End SyncLock
                    Dim sErr As String = ""
                    Try
                        If Not ProcessMessageQueueSoftwareEventList(s, lst, conn, Nothing, sErr) Then
                            bOK = False
                            RaiseLoggedEvent(sender, "Queued event failed: " & sErr, LOG_TYPE.LOG_ERROR)
                        End If
                    Catch ex As Exception
                        bOK = False
                        RaiseLoggedEvent(sender, "Queued event failed: " & GetExceptionText(ex, 25), LOG_TYPE.LOG_ERROR)
                    End Try
                Loop
            Catch ex As Exception
                RaiseLoggedEvent(sender, "Processing the queue: " & GetExceptionText(ex, 25), LOG_TYPE.LOG_ERROR)
                Return False
            Finally
                If conn IsNot Nothing Then conn.Dispose()
            End Try
            If lst.Count > 0 Then
                bOK = PostProcessMessageQueueEvents(lst) And bOK
                RaiseMessageQueueDataChanged(sender, lst)
            End If
            Return bOK
        End Function

#End Region

    End Class

End Namespace
