Imports Ralvaria.Models
Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports Xunit

''' <summary>
''' Each test starts a fresh PluginHost and runs the full sync with UpdateTables before its own
''' checks. host.Lines gives each row as its column values joined by "|", and a null value shows as
''' an empty field, so two null columns read "|".
''' </summary>
Public Class ActivityTests
    ' After the full sync: users 1..4 = Personnel 1001..1004; door 1 = 4001 (zone_2 Lobby),
    ' door 2 = 4002 (zone_1 Lobby = zone 1, zone_2 Office = zone 2); reader 3 = 4002's in-reader.
    Private Shared ReadOnly T0 As DateTime = Ago(0)

    <Fact>
    Public Sub UpdateActivitiesPullsJournalRowsAndMovesLastSync()
        Using host As New PluginHost()
            Dim dm = host.Start()
            Assert.True(dm.UpdateTables(dm))
            ' Ago keeps whole seconds only, so t1 and t2 can be compared directly with the
            ' timestamps read back and formatted from badge_activities.
            Dim t1 = Ago(2), t2 = Ago(1)
            host.EditStore(Sub(ds)
                               ' An InDirection row at door 4002 is expected to give zone_start 1
                               ' and zone_end 2, and an OutDirection row the reverse. Row 13102,
                               ' for example, is expected as user 1 going from zone 2 to zone 1.
                               AddJournal(ds, 13101, t1, True, 1002, 4002, "InDirection")
                               AddJournal(ds, 13102, t2, False, 1001, 4002, "OutDirection")
                               AddJournal(ds, 13103, t2, True, 1004, 4002, "InDirection", "DoorHeldOpen")
                           End Sub)
            Dim state As New Hashtable
            ' The handler keeps the last value of every state key raised, so the test can check
            ' where last_activity_sync was moved.
            AddHandler dm.TableStateChanged, Sub(s As Object, k As String, v As Object) state(k) = v
            Assert.True(dm.UpdateActivities(dm))
            ' Row 13103 has MessageType DoorHeldOpen instead of a card message. It is expected to
            ' be left out, so only two activities appear.
            Assert.Equal({$"{G(13101)}|2|2|1|2|True|{t1}", $"{G(13102)}|1|2|2|1|False|{t2}"},
                         host.Lines("SELECT external_id, user_id, door_id, zone_start_id, zone_end_id, entry_granted, timestamp FROM badge_activities ORDER BY timestamp"))
            ' t2 is the newest MessageUTC among the journal rows, so the sync point is expected to
            ' move exactly there.
            Assert.Equal(t2, state("last_activity_sync"))

            ' Activities off, occupancy on: the same rows give each person's last zone.
            host.Settings.Remove("last_activity_sync")
            dm = host.Start("pull_data_manager_activities", "False")
            Assert.True(dm.UpdateActivities(dm))
            Assert.Equal({$"1|{t2}", $"2|{t1}"}, host.Lines("SELECT current_zone_id, current_zone_timestamp FROM users WHERE external_id IN ('1001', '1002') ORDER BY id"))
            Assert.Equal(2, CInt(host.Value("SELECT COUNT(*) FROM badge_activities")))
        End Using
    End Sub

    ''' <summary>
    ''' With external_id_prefix "X", user rows carry ids such as "X1002". Journal rows still name
    ''' Personnel 1002 and door 4002 by GUID, and these are expected to resolve to user 2 and door 2
    ''' as without a prefix.
    ''' </summary>
    <Fact>
    Public Sub ExternalIdPrefixStillMatchesJournalUsersAndDoors()
        Using host As New PluginHost()
            Dim dm = host.Start("external_id_prefix", "X")
            Assert.True(dm.UpdateTables(dm))
            Dim t1 = Ago(1)
            host.EditStore(Sub(ds) AddJournal(ds, 13101, t1, True, 1002, 4002, "InDirection"))
            Assert.True(dm.UpdateActivities(dm))
            Const sActivities As String = "SELECT user_id, door_id, zone_start_id, zone_end_id FROM badge_activities ORDER BY timestamp"
            Assert.Equal({"2|2|1|2"}, host.Lines(sActivities))
            host.Settings.Remove("last_activity_sync")
            dm = host.Start("pull_data_manager_activities", "False")
            Assert.True(dm.UpdateActivities(dm))
            Assert.Equal({$"2|{t1}"}, host.Lines("SELECT current_zone_id, current_zone_timestamp FROM users WHERE external_id = 'X1002'"))
            ' The journal event the server raises for a scan.
            dm = host.Start("pull_data_manager_activities", "True", "subscribe_journal", "True")
            host.Watch()
            Dim sErr As String = ""
            Assert.Equal(ACTIVITY_RESULT.HIT_PROCESSED_SUCCESSFUL, dm.AddActivity(Scan(True, ""), dm, sErr))
            ' The second, identical row shows that the scan came back through the journal
            ' subscription and was mapped through the prefixed ids the same way as the pulled row.
            Assert.Equal({"2|2|1|2", "2|2|1|2"}, host.Lines(sActivities))
        End Using
    End Sub

    ''' <summary>
    ''' AddActivity is expected to write a journal entry for every scan, granted or not. Only the
    ''' granted scan, run with trigger_admit_status_changes on, changes the person's area and the
    ''' door's admit status.
    ''' </summary>
    <Fact>
    Public Sub AddActivityJournalsScanAndUpdatesPersonAndDoor()
        Using host As New PluginHost()
            Dim dm = host.Start()
            Assert.True(dm.UpdateTables(dm))
            Dim sErr As String = ""
            Assert.Equal(ACTIVITY_RESULT.HIT_PROCESSED_SUCCESSFUL, dm.AddActivity(Scan(False, "Expired"), dm, sErr))
            Dim ds = host.Store()
            ' After the rejected scan, the person is still in area 3001 and the door's AdmitStatus
            ' is still 0.
            Assert.Equal(3001, CInt(ds.Tables("Personnel").Select("ObjectID = 1002")(0)("AreaID")))
            Assert.Equal(0, CInt(ds.Tables("Door").Select("ObjectID = 4002")(0)("AdmitStatus")))

            dm = host.Start("trigger_admit_status_changes", "True")
            Assert.Equal(ACTIVITY_RESULT.HIT_PROCESSED_SUCCESSFUL, dm.AddActivity(Scan(True, ""), dm, sErr))
            Assert.Equal("", sErr)
            ds = host.Store()
            Dim grace = ds.Tables("Personnel").Select("ObjectID = 1002")(0)
            ' Zone 2 is expected to map back to area 3002, with the scan's timestamp T0 as the
            ' access time.
            Assert.Equal(3002, CInt(grace("AreaID")))
            Assert.Equal(T0, grace("AreaAccessTime"))
            Assert.Equal(DoorAdmitStatus.Entry, CType(ds.Tables("Door").Select("ObjectID = 4002")(0)("AdmitStatus"), DoorAdmitStatus))
            ' Journal rows above 13001 are the ones added by the scans, in scan order. The
            ' rejected scan's note "Expired" becomes its RejectCode, and the granted scan from
            ' zone 1 into zone 2 records InDirection.
            Dim j = ds.Tables("JournalLog").Select("ObjectID > 13001", "ObjectID")
            Assert.Equal({$"CardRejected|Card Rejected|{G(1002)}|{G(4002)}", $"CardAdmitted|Card Admitted|{G(1002)}|{G(4002)}"},
                         j.Select(Function(r) String.Join("|", r("MessageType"), r("LogType"), r("PrimaryObjectIdentity"), r("SecondaryObjectIdentity"))))
            Assert.Equal("Expired", XElement.Parse(j(0)("XmlMessage")).Element("RejectCode").Value)
            Assert.Equal("InDirection", XElement.Parse(j(1)("XmlMessage")).Element("Direction").Value)
        End Using
    End Sub

    ''' <summary>
    ''' UpdateOccupancy is expected to copy each person's AreaID and AreaAccessTime into
    ''' current_zone_id and current_zone_timestamp. User 1 is expected to get -1 with T0, and user 2
    ''' zone 1 with the access time already in the store. Users 3 and 4 keep both columns null.
    ''' </summary>
    <Fact>
    Public Sub UpdateOccupancyStoresEachPersonsArea()
        Using host As New PluginHost()
            Dim dm = host.Start()
            Assert.True(dm.UpdateTables(dm))
            host.EditStore(Sub(ds) ds.Tables("Personnel").Select("ObjectID = 1001")(0)("AreaAccessTime") = T0)
            host.Connect()
            Assert.True(dm.UpdateOccupancy(dm))
            Assert.Equal({$"-1|{T0}", $"1|{New DateTime(2026, 1, 12, 9, 30, 0)}", "|", "|"},
                         host.Lines("SELECT current_zone_id, current_zone_timestamp FROM users ORDER BY id"))
        End Using
    End Sub

    ''' <summary>
    ''' While watching, persisting or deleting a Personnel object on the server is expected to reach
    ''' the users table at once, with deletion setting deleted_at rather than removing the row.
    ''' </summary>
    <Fact>
    Public Sub WatchingStoresServerChangesAndJournalEvents()
        Using host As New PluginHost()
            Dim dm = host.Start()
            Assert.True(dm.UpdateTables(dm))
            host.Watch()
            Dim srv = ClientServerConnection.Instance
            Dim vera As Personnel = srv.FindObject(GetType(Personnel), "ObjectID=?", 1004)
            vera.SetProperty("FirstName", "Veronica")
            srv.PersistObject(vera)
            Assert.Equal("Veronica", host.Value("SELECT first_name FROM users WHERE external_id = '1004'"))
            srv.DeleteObject(vera)
            Assert.IsType(Of DateTime)(host.Value("SELECT deleted_at FROM users WHERE external_id = '1004'"))
            Dim sErr As String = ""
            dm.AddActivity(Scan(True, ""), dm, sErr)
            ' Without subscribe_journal, AddActivity alone stores no badge_activities row. The row
            ' appears only once the journal is subscribed and watched, as below.
            Assert.Equal(0, CInt(host.Value("SELECT COUNT(*) FROM badge_activities")))

            dm = host.Start("subscribe_journal", "True")
            host.Watch()
            dm.AddActivity(Scan(True, ""), dm, sErr)
            Assert.Equal({"2|2|1|2|True"}, host.Lines("SELECT user_id, door_id, zone_start_id, zone_end_id, entry_granted FROM badge_activities"))

            ' Once watching stops, server changes no longer reach the database.
            host.StopWatching()
            Dim ada As Personnel = srv.FindObject(GetType(Personnel), "ObjectID=?", 1001)
            ada.SetProperty("FirstName", "Adeline")
            srv.PersistObject(ada)
            Assert.Equal("Ada", host.Value("SELECT first_name FROM users WHERE external_id = '1001'"))
        End Using
    End Sub

    ''' <summary>
    ''' With enable_msmq on, a change persisted on the server is expected to reach the badges only
    ''' when ProcessMessageQueue runs. Disabling the person sets active False and marks the badge
    ''' that had no reason "User Disabled". The badge already marked "Not Active Yet" keeps that
    ''' reason, and re-enabling clears only the "User Disabled" mark.
    ''' </summary>
    <Fact>
    Public Sub QueuedUserDisableMarksAndClearsBadges()
        Using host As New PluginHost()
            Dim dm = host.Start("enable_msmq", "True")
            Assert.True(dm.UpdateTables(dm))
            host.Watch()
            Dim srv = ClientServerConnection.Instance
            Dim ada As Personnel = srv.FindObject(GetType(Personnel), "ObjectID=?", 1001)
            Const sBadges As String = "SELECT u.active, b.invalid FROM badges b JOIN users u ON u.id = b.user_id WHERE u.external_id = '1001' ORDER BY b.id"
            ada.SetProperty("Disabled", True)
            srv.PersistObject(ada)
            ' Before the queue is processed, neither the user nor the badges have changed.
            Assert.Equal({"True|", "True|Not Active Yet"}, host.Lines(sBadges))
            Assert.True(dm.ProcessMessageQueue(dm))
            Assert.Equal({"False|User Disabled", "False|Not Active Yet"}, host.Lines(sBadges))
            ada.SetProperty("Disabled", False)
            srv.PersistObject(ada)
            Assert.True(dm.ProcessMessageQueue(dm))
            Assert.Equal({"True|", "True|Not Active Yet"}, host.Lines(sBadges))
        End Using
    End Sub

    <Fact>
    Public Sub AddActivityTurnsDenialNotesIntoRejectReasons()
        ' The array holds pairs of a denial note and the RejectCode expected for it. For example,
        ' "Reader: Deny Antipassback" gives "AreaLockout", and the unmatched note "Other" falls
        ' back to "Clearance".
        Dim cases = {"Deny", "Clearance", "Access Denied", "Clearance", "Card Expired", "Expired", "Badge Disabled", "Disabled",
                     "Lost", "Lost", "Inactive", "NotActivited", "Not Active Yet", "NotActivited", "Not At This Time", "NotTime",
                     "Invalid Facility Code", "FacilityCode", "Reader: Deny Antipassback", "AreaLockout", "Other", "Clearance"}
        Using host As New PluginHost()
            Dim dm = host.Start()
            Assert.True(dm.UpdateTables(dm))
            Dim sErr As String = ""
            ' Step 2 sends each note once, and the expected list below takes the odd-indexed
            ' entries in the same order.
            For i As Integer = 0 To cases.Length - 1 Step 2
                dm.AddActivity(Scan(False, cases(i)), dm, sErr)
            Next
            ' User 99 is not among the synced users, so this scan is expected to be journalled as
            ' UnknownCard even though its note is "Expired".
            dm.AddActivity(New BadgeActivityData With {.reader_id = 3, .user_id = 99, .badge_no = "1", .notes = "Expired", .timestamp = T0}, dm, sErr)
            Dim expected = cases.Where(Function(s, i) i Mod 2 = 1).Concat({"UnknownCard"})
            Assert.Equal(expected, host.Store().Tables("JournalLog").Select("ObjectID > 13001", "ObjectID").
                         Select(Function(r) XElement.Parse(r("XmlMessage")).Element("RejectCode").Value))
        End Using
    End Sub

    ''' <summary>
    ''' The read window is expected to start at least min_journal_hours and at most journal_hours
    ''' before now, whatever last_activity_sync says.
    ''' </summary>
    <Fact>
    Public Sub UpdateActivitiesClampsWindowBetweenMinAndMaxJournalHours()
        Using host As New PluginHost()
            Dim dm = host.Start()
            Assert.True(dm.UpdateTables(dm))
            host.EditStore(Sub(ds)
                               AddJournal(ds, 13101, Ago(30), True, 1002, 4002, "InDirection")
                               AddJournal(ds, 13102, Ago(4), True, 1002, 4002, "InDirection")
                               AddJournal(ds, 13103, Ago(2), True, 1002, 4002, "InDirection")
                           End Sub)
            Const sPulled As String = "SELECT external_id FROM badge_activities ORDER BY external_id"
            ' Last sync an hour ago, min 3 hours: the row 2 hours old is read again, not the 4-hour one.
            dm = host.Start("min_journal_hours", "3", "last_activity_sync", Ago(1))
            Assert.True(dm.UpdateActivities(dm))
            Assert.Equal({G(13103)}, host.Lines(sPulled))
            ' Last sync 3 days ago, max 24 hours: the 30-hour-old row stays out.
            dm = host.Start("min_journal_hours", "0", "journal_hours", "24", "last_activity_sync", Ago(72))
            Assert.True(dm.UpdateActivities(dm))
            Assert.Equal({G(13102), G(13103)}, host.Lines(sPulled))
        End Using
    End Sub

    ''' <summary>
    ''' The components are rebuilt without milliseconds or ticks, which truncates the current UTC
    ''' time to whole seconds. The result has Unspecified kind, which DateTime equality ignores.
    ''' </summary>
    Private Shared Function Ago(iHours As Integer) As DateTime
        Dim t As DateTime = DateTime.UtcNow.AddHours(-iHours)
        Return New DateTime(t.Year, t.Month, t.Day, t.Hour, t.Minute, t.Second)
    End Function

    ''' <summary>
    ''' Builds a GUID-form string whose last group is the id padded to 12 digits, so 13101 gives
    ''' "00000000-0000-0000-0000-000000013101". It serves as the identity of journal rows, persons
    ''' and doors alike.
    ''' </summary>
    Private Shared Function G(id As Integer) As String
        Return $"00000000-0000-0000-0000-{id:D12}"
    End Function

    ' A scan by Grace (user 2) at the Office door (door 2), from the Lobby (zone 1) into the Office (zone 2).
    Private Shared Function Scan(bGranted As Boolean, sNotes As String) As ActivityData
        Return New BadgeActivityData With {.reader_id = 3, .door_id = 2, .zone_start_id = 1, .zone_end_id = 2, .user_id = 2, .user_name = "Grace",
            .badge_no = "4455667788", .entry_granted = bGranted, .notes = sNotes, .timestamp = T0}
    End Function

    ''' <summary>
    ''' MessageType follows bAdmitted unless sType overrides it, while LogType always follows
    ''' bAdmitted. The person goes in the primary identity and the door in the secondary one, and
    ''' the XML carries only the direction.
    ''' </summary>
    Private Shared Sub AddJournal(ds As DataSet, id As Integer, dt As DateTime, bAdmitted As Boolean, iPerson As Integer, iDoor As Integer, sDirection As String, Optional sType As String = Nothing)
        Dim r As DataRow = ds.Tables("JournalLog").NewRow()
        r("ObjectID") = id
        r("GUID") = G(id)
        r("MessageType") = If(sType, If(bAdmitted, "CardAdmitted", "CardRejected"))
        r("MessageUTC") = dt
        r("LogType") = If(bAdmitted, "Card Admitted", "Card Rejected")
        r("PrimaryObjectName") = "Person " & iPerson
        r("PrimaryObjectIdentity") = G(iPerson)
        r("SecondaryObjectIdentity") = G(iDoor)
        r("XmlMessage") = $"<Card><Direction>{sDirection}</Direction></Card>"
        ds.Tables("JournalLog").Rows.Add(r)
    End Sub
End Class
