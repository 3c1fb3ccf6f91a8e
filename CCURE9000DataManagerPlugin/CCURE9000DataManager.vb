' Connects this data manager to an access-control server through the shared ClientServerConnection
' singleton, using net.tcp session and stream addresses built from the configured host and ports.
' SetSettings loads the settings hashtable into the private fields, and most other methods read
' those fields. Each public sync entry point first calls GetStatus, which checks for a live
' channel and reconnects if needed. UpdateActivities works out a journal time window from the
' last-sync field and the hour limits, and hands a filter to HandleJournalPull. HandleJournalPull
' turns each journal row into activity data and raises it in two batches, then the last-sync time
' is saved back through a table-state event.
Imports DataManagerBase
Imports Ralvaria.Models
Imports Ralvaria.Utilities
Imports Ralvaria.Utilities.Logging
Imports SoftwareHouse.CrossFire.Common.DataServiceLayer
Imports SoftwareHouse.CrossFire.Common.Objects
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.CrossFire.Common.Core
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports System.Data.Common
Imports SQLImportDataManagerPlugin
Imports Ralvaria.DatabaseSync


Partial Public Class CCURE9000DataManager
    Inherits SQLImportDataManager

    ''' <summary>
    ''' Host name or address used by both BuildSessionURI and BuildStreamURI.
    ''' </summary>
    Private m_sServerIP As String = "localhost"
    Private m_sReaderFilter As String = ""
    Private m_sDoorFilter As String = ""
    Private m_sClearanceGroup As String = ""
    Private m_iDefaultClearanceProfileID As Integer = -1
    Private m_iDefaultUserProfileID As Integer = -1
    ''' <summary>
    ''' Port for the session endpoint built in BuildSessionURI; GetStatus connects through this
    ''' address.
    ''' </summary>
    Private m_iServerSessionPort As Integer = 8999
    Private m_iServerStreamPort As Integer = 8997
    ''' <summary>
    ''' Upper bound, in hours, on how far back UpdateActivities will query the journal, however old
    ''' the last sync is.
    ''' </summary>
    Private m_iMaxJournalHours As Integer = 24
    ''' <summary>
    ''' When above zero, the journal query always reaches back at least this many hours, even if the
    ''' last sync was more recent.
    ''' </summary>
    Private m_iMinJournalHours As Integer = 0
    Private m_bTriggerDoorAdmitStatusChanges As Boolean = False
    Private m_sAdditionalUDFForBadge As String = ""
    Private m_bUseCHUIDBadge As Boolean = True
    Private m_bTrimCHUID As Boolean = True
    Private m_htCHUIDs As Hashtable = Nothing
    Private m_bMapVisitorFields As Boolean = False
    Private m_bUsePersonnelTypeForCompany As Boolean = True
    Private m_bIgnoreDisabledPersonnel As Boolean = False
    Private m_bNoImages As Boolean = False
    Private m_bEnableSQLImport As Boolean = False
    Private m_iPartialSyncImport As Integer = -1
    Private m_iFullSyncImport As Integer = -1


    Private m_sInnometriksFieldToMap As String = "Text5"

    Private m_CustomUserFields As Hashtable = Nothing

    Private m_bLoopThroughGroups As Boolean = False
    Private m_bEnablePagination As Boolean = False
    Private m_iPaginationSize As Integer = 1000   ' process in batches of 1000


    Private m_sCCUREPath As String = ""

    ''' <summary>
    ''' Timestamp from which the next journal pull starts. It is compared against UTC times in
    ''' UpdateActivities and is written back under "last_activity_sync" so SetSettings can reload
    ''' it.
    ''' </summary>
    Private m_dtLastActivitySync As DateTime

    Private m_bSubscribedToJournalEvents As Boolean = False
    Private m_bVerboseJournalLog As Boolean = False

    ''' <summary>
    ''' The assembly-resolve handler is hooked before type descriptors are registered, so any
    ''' assembly that registration needs can already be resolved. A registration failure is ignored
    ''' and construction still succeeds; only cancellation is passed on.
    ''' </summary>
    Sub New()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve
        Try

            DataTypeService.Instance.RegisterTypeDescriptors()
        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            'Carry on if registration fails
        End Try
    End Sub

    Public Overrides Function GetDataManagerType() As DataManagerBase.modDataManagerEnums.DATAMANAGER_TYPE
        Return modDataManagerEnums.DATAMANAGER_TYPE.API_DATA_MANAGER
    End Function

    ''' <summary>
    ''' Keys in the first group (server_ip through door_filter) keep the field's current value when
    ''' absent. From default_clearance_user_profile on, a missing key resets the field to its
    ''' default, so calling this twice with fewer keys clears those later settings. The base
    ''' settings are applied first.
    ''' </summary>
    Public Overrides Sub SetSettings(ByVal ht As System.Collections.Hashtable, _
      ByVal dbConn As Ralvaria.Utilities.cDb)
        MyBase.SetSettings(ht, dbConn)

        If ht.ContainsKey("server_ip") Then
            m_sServerIP = CType(ht("server_ip"), String)
        End If
        If ht.ContainsKey("session_port") Then
            m_iServerSessionPort = CInt(ht("session_port"))
        End If
        If ht.ContainsKey("stream_port") Then
            m_iServerStreamPort = CInt(ht("stream_port"))
        End If
        If ht.ContainsKey("journal_hours") Then
            m_iMaxJournalHours = CInt(ht("journal_hours"))
        End If
        If ht.ContainsKey("min_journal_hours") Then
            m_iMinJournalHours = CInt(ht("min_journal_hours"))
        End If
        If ht.ContainsKey("trigger_admit_status_changes") Then
            m_bTriggerDoorAdmitStatusChanges = CBool(ht("trigger_admit_status_changes"))
        End If

        If ht.ContainsKey("additional_udf_for_badge") Then
            m_sAdditionalUDFForBadge = ht("additional_udf_for_badge")
        End If
        If ht.ContainsKey("use_chuid_badge") Then
            m_bUseCHUIDBadge = CBool(ht("use_chuid_badge"))
        End If
        If ht.ContainsKey("trim_chuid") Then
            m_bTrimCHUID = CBool(ht("trim_chuid"))
        End If
        If ht.ContainsKey("map_visitor_fields") Then
            m_bMapVisitorFields = CBool(ht("map_visitor_fields"))
        End If

        If ht.ContainsKey("use_personnel_type_for_company") Then
            m_bUsePersonnelTypeForCompany = CBool(ht("use_personnel_type_for_company"))
        End If

        If ht.ContainsKey("set_clearance_group") Then
            m_sClearanceGroup = CStr(ht("set_clearance_group"))
        End If

        If ht.ContainsKey("reader_filter") Then
            m_sReaderFilter = CStr(ht("reader_filter"))
        End If
        If ht.ContainsKey("door_filter") Then
            m_sDoorFilter = CStr(ht("door_filter"))
        End If

        If ht.Contains("default_clearance_user_profile") Then
            m_iDefaultClearanceProfileID = CInt(ht("default_clearance_user_profile"))
        Else
            m_iDefaultClearanceProfileID = -1
        End If
        If ht.Contains("dm_default_user_profile") Then
            m_iDefaultUserProfileID = CInt(ht("dm_default_user_profile"))
        Else
            m_iDefaultUserProfileID = -1
        End If

        If ht.Contains("ignore_disabled_personnel") Then
            m_bIgnoreDisabledPersonnel = CBool(ht("ignore_disabled_personnel"))
        Else
            m_bIgnoreDisabledPersonnel = False
        End If

        If ht.ContainsKey("ccure_client_path") Then
            m_sCCUREPath = ht("ccure_client_path")
        Else
            m_sCCUREPath = "c:\Program Files (x86)\Tyco\CCURE Client\"
        End If

        If ht.ContainsKey("no_images") Then
            m_bNoImages = CBool(ht("no_images"))
        Else
            m_bNoImages = False
        End If

        ' The occupancy flag falls back to the older "update_occupancy" key and then to True. The
        ' chosen value is written back under the new key, so the caller's hashtable holds the
        ' resolved setting from then on.
        If ht.ContainsKey("pull_data_manager_occupancy") Then
            m_bPullOccupancy = CBool(ht("pull_data_manager_occupancy"))
        Else
            If ht.ContainsKey("update_occupancy") Then
                m_bPullOccupancy = CBool(ht("update_occupancy"))
            Else
                m_bPullOccupancy = True
            End If
            ht("pull_data_manager_occupancy") = m_bPullOccupancy
        End If

        If ht.ContainsKey("enable_sql_imports") Then
            m_bEnableSQLImport = CBool(ht("enable_sql_imports"))
        Else
            m_bEnableSQLImport = False
        End If

        If ht.ContainsKey("partial_sync_import") Then
            m_iPartialSyncImport = CInt(ht("partial_sync_import"))
        Else
            m_iPartialSyncImport = -1
        End If

        If ht.ContainsKey("full_sync_import") Then
            m_iFullSyncImport = CInt(ht("full_sync_import"))
        Else
            m_iFullSyncImport = -1
        End If

        If ht.ContainsKey("innometriks_field") Then
            m_sInnometriksFieldToMap = CStr(ht("innometriks_field"))
        Else
            m_sInnometriksFieldToMap = "Text5"
        End If

        ' Custom field definitions are replaced only when the key is present; otherwise any
        ' previously parsed table stays in place.
        If ht.Contains("customFields") Then
            'check for custom field definitions
            m_CustomUserFields = modDataManagerSettingsJson.ParseCustomFieldsToHashtable(ht("customFields"))
        End If
        If ht.ContainsKey("loop_through_groups") Then
            m_bLoopThroughGroups = CBool(ht("loop_through_groups"))
        Else
            m_bLoopThroughGroups = False
        End If

        If ht.ContainsKey("enable_pagination") Then
            m_bEnablePagination = CBool(ht("enable_pagination"))
        Else
            m_bEnablePagination = False
        End If

        If ht.ContainsKey("pagination_size") Then
            m_iPaginationSize = CInt(ht("pagination_size"))
        Else
            m_iPaginationSize = 1000
        End If

        If ht.ContainsKey("last_activity_sync") Then
            m_dtLastActivitySync = NullToDate(ht("last_activity_sync"))
        Else
            'initialize the sync date to 1970 so that all activities will be pulled on the initial sync
            m_dtLastActivitySync = New DateTime(1970, 1, 1)
        End If
        If ht.ContainsKey("subscribe_journal") Then
            m_bSubscribedToJournalEvents = CBool(ht("subscribe_journal"))
        Else
            m_bSubscribedToJournalEvents = False
        End If
        If ht.ContainsKey("verbose_journal_log") Then
            m_bVerboseJournalLog = CBool(ht("verbose_journal_log"))
        Else
            m_bVerboseJournalLog = False
        End If

    End Sub

    Private Function BuildSessionURI() As Uri
        Return New Uri("net.tcp://" & m_sServerIP & ":" & m_iServerSessionPort & "/CrossFire/IClientSession")
    End Function

    Private Function BuildStreamURI() As Uri
        Return New Uri("net.tcp://" & m_sServerIP & ":" & m_iServerStreamPort & "/CrossFire/IClientStream")
    End Function

    ''' <summary>
    ''' Returns the whole personnel collection as a table, or Nothing if the connection check fails
    ''' or the server returns anything other than a collection. A ServerResult has its exception
    ''' logged before Nothing is returned.
    ''' </summary>
    Public Function TestGetPersonnel(ByVal sender As Object) As DataTable
        Dim sErr As String = ""
        If Not GetStatus(sender, sErr) Then
            Return Nothing
        End If


        Dim collPersonnel As Object = Nothing


        collPersonnel = ClientServerConnection.Instance.FindCollection(GetType(Personnel), Nothing, Nothing)
        If TypeOf collPersonnel Is IDataServiceCollection Then
            Return CType(collPersonnel, IDataServiceCollection).DataTable

        ElseIf TypeOf collPersonnel Is ServerResult Then
            Dim sr As ServerResult = CType(collPersonnel, ServerResult)
            RaiseLoggedEvent(sender, modGeneral.GetExceptionText(sr.Exception, 25), LOG_TYPE.LOG_ERROR)
            Return Nothing
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Same pattern as TestGetPersonnel but for credentials, and a ServerResult is not logged.
    ''' </summary>
    Public Function TestGetBadges() As DataTable
        Dim sErr As String = ""
        If Not GetStatus(Me, sErr) Then
            Return Nothing
        End If

        Dim collBadges As Object = ClientServerConnection.Instance.FindCollection(GetType(Credential), Nothing, Nothing)

        ' A Nothing or fault result gives Nothing rather than an empty table.
        If TypeOf collBadges Is IDataServiceCollection Then
            Return collBadges.DataTable

        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Opens the setup form on the current settings table and database connection and returns the
    ''' form's dialog result.
    ''' </summary>
    Public Overloads Overrides Function ShowSettingsForm() As System.Windows.Forms.DialogResult
        Dim dmSetup As New frmCCURE9000DataManager
        Return dmSetup.ShowCCURE9000DataSetup(m_htSettings, g_dbConn)

    End Function


    ''' <summary>
    ''' Checks for an already wired channel first and reconnects only when that check fails.
    ''' ChangeUriAndConnect is tried up to two times, and exceptions from it are discarded so the
    ''' second attempt still runs. sErr is set only when all attempts fail; a ping exception is
    ''' logged but does not stop the reconnect.
    ''' </summary>
    Public Overrides Function GetStatus(sender As Object, ByRef sErr As String) As Boolean
        Dim sessionUri As Uri = BuildSessionURI()

        Dim bOK As Boolean = False
        'test for wired state in case we're already connected
        Try
            bOK = PingCCUREServerAndEnsureConnected(sErr)
        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            RaiseLoggedEvent(sender, "PingCCUREServerAndEnsureConnected failed: " & modGeneral.GetExceptionText(ex, 25), LOG_TYPE.LOG_ERROR)
        End Try

        If Not bOK Then
            Try
                bOK = ClientServerConnection.Instance.ChangeUriAndConnect(sessionUri)
            Catch ex As OperationCanceledException
                Throw ex
            Catch ex As Exception
            End Try
            If Not bOK Then
                Try
                    bOK = ClientServerConnection.Instance.ChangeUriAndConnect(sessionUri)
                Catch ex As OperationCanceledException
                    Throw ex
                Catch ex As Exception
                End Try
            End If

            If Not bOK Then
                sErr = "Could not connect to service at " & sessionUri.ToString
            End If
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Both a plain valid connection and one that needs re-authentication count as connected. Any
    ''' exception other than cancellation yields False instead of propagating, so GetStatus can fall
    ''' through to a reconnect.
    ''' </summary>
    Public Function PingCCUREServerAndEnsureConnected(ByRef sErr As String) As Boolean

        'method described in Qtracker 47925
        Dim bOK As Boolean = False

        Try
            Dim eCS As ClientServerConnectedStatus = ClientServerConnection.IsChannelWired(BuildSessionURI)
            bOK = (eCS = ClientServerConnectedStatus.WIRED_AND_VALID_CONNECTION) Or (eCS = ClientServerConnectedStatus.WIRED_AND_VALID_CONNECTION_REAUTH_REQUIRED)

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            bOK = False
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Returns False without pulling anything when the connection fails or when neither activities
    ''' nor occupancy pulling is enabled.
    ''' </summary>
    Public Overrides Function UpdateActivities(ByVal sender As Object) As Boolean

        Dim bOK As Boolean = True

        Dim sErr As String = ""

        Try
            RaiseLoggedEvent(sender, "UpdateActivities Begin", LOG_TYPE.LOG_INFO)
            bOK = GetStatus(sender, sErr)
            If Not bOK Then
                RaiseLoggedEvent(sender, "Error : " & sErr, LOG_TYPE.LOG_ERROR)
                Return False
            End If

            If Not (m_bActivitiesFromDM Or m_bPullOccupancy) Then
                RaiseLoggedEvent(sender, "Must have activities or occupancy updates enabled to run activity sync", LOG_TYPE.LOG_INFO)
                Return False
            End If

            Dim lastUpdateTime As DateTime
            Dim sWhereClause As String = ""
            ' All window limits are measured back from the current UTC time.
            lastUpdateTime = Now.ToUniversalTime
            Dim dtCurr As DateTime = m_dtLastActivitySync
            Dim dtAgeOfOldest As DateTime = lastUpdateTime.AddHours(-m_iMinJournalHours)
            Dim dtOldest As DateTime = lastUpdateTime.AddHours(-m_iMaxJournalHours)
            ' With max 24 and min 0, an initial sync (last sync at the 1970 default) starts 24
            ' hours back. With min 2 and a last sync 30 minutes ago, the start moves back to 2
            ' hours ago. The minimum is applied only when the maximum did not already clamp the
            ' start.
            If dtCurr < dtOldest Then
                dtCurr = dtOldest
            ElseIf m_iMinJournalHours > 0 Then
                If dtCurr > dtAgeOfOldest Then
                    dtCurr = dtAgeOfOldest
                End If
            End If

            ' Filters to card-type messages newer than the window start, formatted as
            ' year-month-day hour:minute:second with all parts except the year zero-padded.
            ' Fractional seconds are dropped, so entries within the same second as the start are
            ' excluded by the strict comparison.
            sWhereClause = "MessageType Like 'Card%' AND MessageUTC > '" & dtCurr.Year & "-" & dtCurr.Month.ToString("D2") & "-" & dtCurr.Day.ToString("D2") & " " & dtCurr.Hour.ToString("D2") & ":" & _
                dtCurr.Minute.ToString("D2") & ":" & dtCurr.Second.ToString("D2") & "'"

            If bOK Then
                RaiseLoggedEvent(sender, "Attempting to pull activities since " & dtCurr.ToLocalTime.ToLongDateString & " at " & dtCurr.ToLocalTime.ToLongTimeString, LOG_TYPE.LOG_INFO)
                ' Starts from the stored sync time. HandleJournalPull passes it by reference to
                ' each ProcessJournalEntry call, and the stored time only moves forward if the
                ' returned value is later and the pull succeeded.
                Dim dtNewLastSync As DateTime = m_dtLastActivitySync
                bOK = HandleJournalPull(sender, sWhereClause, sErr, dtNewLastSync)
                'save the last activity sync time to the config table to be retrieved next time the connector is started
                If bOK AndAlso (dtNewLastSync > m_dtLastActivitySync) Then
                    m_dtLastActivitySync = dtNewLastSync
                    Me.RaiseTableStateChangedFromDataManager(sender, "last_activity_sync", m_dtLastActivitySync)
                End If
            End If

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            bOK = False
            sErr = modGeneral.GetExceptionText(ex, 25)
        End Try
        ' Success and failure both end with one summary log line whose severity follows the
        ' result.
        Dim sStatus As String = CStr(IIf(bOK, "Finished Successfully", "Failed with error: " & sErr))
        Dim iLogType As LOG_TYPE = CType(IIf(bOK, LOG_TYPE.LOG_INFO, LOG_TYPE.LOG_ERROR), LOG_TYPE)

        RaiseLoggedEvent(sender, "UpdateActivities " & sStatus, iLogType)
        Return bOK

    End Function 'UpdateActivities

    ''' <summary>
    ''' Fetches the journal rows matching sWhere and converts each row with ProcessJournalEntry
    ''' inside an open connection and transaction. Rows that yield Nothing are skipped.
    ''' BadgeActivityData results and all other results are collected in separate lists. The two
    ''' lists are raised only after every row is processed, and only if no error occurred.
    ''' </summary>
    Private Function HandleJournalPull(ByVal sender As Object, ByVal sWhere As String, ByRef sErr As String, ByRef dtTimeOut As DateTime) As Boolean
        Dim bOK As Boolean = True



        Dim alBadgeActivities As New List(Of BaseData)
        Dim alStateChangeActivities As New List(Of BaseData)

        Dim dssActivities As DataServiceCollection = Nothing

        Try

            Dim collActivities As Object = ClientServerConnection.Instance.FindCollection(GetType(JournalLog), sWhere, Nothing)
            ' A Nothing result or a server fault marks the pull as failed, so no rows are
            ' processed and no events are raised.
            If collActivities Is Nothing Then
                bOK = False
            ElseIf TypeOf collActivities Is DataServiceCollection Then
                dssActivities = CType(collActivities, DataServiceCollection)
            ElseIf TypeOf collActivities Is ServerResult Then
                bOK = False
                RaiseLoggedEvent(sender, collActivities.Fault.Message, LOG_TYPE.LOG_ERROR)
            End If

            If bOK AndAlso Not collActivities Is Nothing Then
                Dim sCCUREJournalConnectionString As String = ""

                Using dbCCUREJournal As DbConnection = g_dbConn.CreateDbConnection(sCCUREJournalConnectionString)
                    dbCCUREJournal.Open()
                    Using dbTrans As DbTransaction = dbCCUREJournal.BeginTransaction()

                        ' dtTimeOut is shared across all rows, so each ProcessJournalEntry call
                        ' sees whatever value the previous rows left in it.
                        For Each r As DataRow In dssActivities.DataTable.Rows
                            Dim oResult As BaseData = ProcessJournalEntry(sender, r, dbCCUREJournal, dbTrans, dtTimeOut)
                            If Not oResult Is Nothing Then
                                If TypeOf oResult Is BadgeActivityData Then
                                    alBadgeActivities.Add(oResult)
                                Else
                                    alStateChangeActivities.Add(oResult)
                                End If
                            End If
                        Next
                    End Using
                End Using
            End If
            ' Badge activities are raised before the last-zone updates, and each event is raised
            ' only when its list is non-empty.
            If bOK Then
                If alBadgeActivities.Count > 0 Then
                    RaiseActivitiesAdded(sender, alBadgeActivities)
                End If
                If alStateChangeActivities.Count > 0 Then
                    RaiseUsersLastZoneUpdated(sender, alStateChangeActivities, False)
                End If
            End If
        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            bOK = False
            sErr = "Error in pulling activities: " & modGeneral.GetExceptionText(ex, 25)
        End Try

        Return bOK

    End Function
    ''' <summary>
    ''' The partial update runs only when the connection check succeeds. A failed check or a thrown
    ''' error skips RunPartialUpdates and goes straight to the error log line with sErr.
    ''' </summary>
    Public Overrides Function UpdatePartialTables(ByVal sender As Object) As Boolean
        Dim bOK As Boolean = False
        Dim sErr As String = ""

        RaiseLoggedEvent(sender, "Partial Table Update Begin:  " & Now.ToLongTimeString, LOG_TYPE.LOG_INFO)
        Try


            bOK = GetStatus(sender, sErr)

        Catch ex As OperationCanceledException
            Throw ex
        Catch ex As Exception
            sErr = modGeneral.GetExceptionText(ex, 25)
            RaiseLoggedEvent(sender, "Error In Partial Update:" & sErr, LOG_TYPE.LOG_ERROR)
            bOK = False
        End Try


        If bOK Then
            ' Whatever RunPartialUpdates returns, with sErr passed by reference, decides whether
            ' the finish is logged as an error or as success.
            bOK = RunPartialUpdates(sender, sErr, False, Nothing)
        End If

        If Not bOK Then
            RaiseLoggedEvent(sender, "Partial Table Update Finished with Error" & vbCrLf & sErr & Now.ToLongTimeString(), LOG_TYPE.LOG_ERROR)
        Else
            RaiseLoggedEvent(sender, "Partial Table Update Finished.  " & Now.ToLongTimeString(), LOG_TYPE.LOG_INFO)
        End If
        Return bOK

    End Function

End Class
