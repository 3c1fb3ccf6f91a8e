Imports System.Data.Common
Imports DataManagerBase
Imports Xunit

''' <summary>
''' The sample store holds people 1001 to 1004 and credentials 2001 to 2006, which these tests
''' expect in the target tables.
''' </summary>
Public Class SyncTests
    ' Sets up import 7 (sImportSQL on this test database into sTable) and starts the plug-in running it on partial syncs.
    Private Shared Sub StartWithImport(host As PluginHost, sSetup As String, sTable As String, sImportSQL As String)
        Dim sErr As String = ""
        ' The connection string, table name and import SQL go in as parameters, so quotes inside
        ' the import SQL need no escaping.
        Dim lst As New List(Of DbParameter) From {host.db.NewDbParameter("cs", DbType.String, PluginHost.ConnectionString),
            host.db.NewDbParameter("tbl", DbType.String, sTable), host.db.NewDbParameter("sql", DbType.String, sImportSQL)}
        ' sSetup runs first in the same batch, creating the source tables that the import reads. A
        ' Nothing result means the batch failed, and sErr gives the reason.
        Assert.True(host.db.GetDataTableBySQL(sSetup & "INSERT INTO startup_import_databases (id, connection_type, connection_string) VALUES (7, 'MySQL', @cs);" &
            "INSERT INTO startup_import_tables (startup_import_id, table_name, import_sql) VALUES (7, @tbl, @sql)", lst, Nothing, Nothing, sErr) IsNot Nothing, sErr)
        host.Start("enable_sql_imports", "True", "partial_sync_import", "7")
    End Sub

    <Fact>
    Public Sub TestGetPersonnelAndBadgesReturnTheServerRows()
        Using host As New PluginHost()
            Dim dm = host.Start()
            ' Both helpers are expected to return the server rows in ObjectID order.
            Assert.Equal({1001, 1002, 1003, 1004}, dm.TestGetPersonnel(dm).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ObjectID"))))
            Assert.Equal({2001, 2002, 2003, 2004, 2005, 2006}, dm.TestGetBadges().Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ObjectID"))))
            ' With an unreachable server, both helpers return Nothing instead of throwing.
            dm = host.Start("server_ip", "nosuchserver.invalid")
            Assert.Null(dm.TestGetPersonnel(dm))
            Assert.Null(dm.TestGetBadges())
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTablesStoresUsersBadgesCompaniesGroupsAndProfiles()
        Using host As New PluginHost()
            ' Turing is disabled; his badge itself is not.
            host.EditStore(Sub(ds) ds.Tables("Credential").Select("ObjectID = 2003")(0)("Disabled") = False)
            Dim dm = host.Start()
            Assert.True(dm.UpdateTables(dm))
            ' The disabled 1003 is inactive and has no profile. The All Doors members 1001 and
            ' 1002 get profile 2, and 1004 gets none.
            Assert.Equal("1001,Ada,Lovelace,True,Employee,2;1002,Grace,Hopper,True,Employee,2;1003,Alan,Turing,False,Employee,;1004,Vera,Visitor,True,Visitor,",
                host.Text("SELECT u.external_id, first_name, last_name, active, c.name, user_profile_id FROM users u LEFT JOIN companies c ON c.id = u.company_id ORDER BY 1"))
            ' 2003 reads User Disabled because of its owner, since its own Disabled flag was
            ' cleared. 2002 shows the CHUID-derived number under the sample settings.
            Assert.Equal("2001,12345,1001,;2002,4455667788,1002,;2003,33333,1003,User Disabled;2004,44444,1004,Lost;2005,55555,1002,Expired;2006,66666,1001,Not Active Yet",
                host.Text("SELECT b.external_id, badge_no, u.external_id, invalid FROM badges b LEFT JOIN users u ON u.id = b.user_id ORDER BY 1"))
            ' Only live memberships count, and 1003 belongs to no group.
            Assert.Equal("5001,All Doors,1001;5001,All Doors,1002;5002,Lobby Only,1004",
                host.Text("SELECT g.external_id, g.name, u.external_id FROM groups_users gu JOIN groups g ON g.id = gu.group_id JOIN users u ON u.id = gu.user_id WHERE gu.deleted_at IS NULL ORDER BY 1, 3"))
            ' Leaving "All Doors" sets the default profile back: one member left, then none.
            host.EditStore(Sub(ds) ds.Tables("PersonnelClearancePair").Select("ObjectID = 6002")(0).Delete())
            Assert.True(dm.UpdateTables(dm))
            ' 1002 has lost its All Doors pair and falls to profile 1, while 1001 still holds pair
            ' 6001 and keeps profile 2.
            Assert.Equal("1001,2;1002,1", host.Text("SELECT external_id, user_profile_id FROM users WHERE user_profile_id IS NOT NULL ORDER BY 1"))
            host.EditStore(Sub(ds) ds.Tables("PersonnelClearancePair").Select("ObjectID = 6001")(0).Delete())
            Assert.True(dm.UpdateTables(dm))
            ' Once 6001 is also gone, 1001 returns to profile 1, and neither user goes back to a
            ' NULL profile.
            Assert.Equal("1001,1;1002,1", host.Text("SELECT external_id, user_profile_id FROM users WHERE user_profile_id IS NOT NULL ORDER BY 1"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdatePartialTablesStoresZonesReadersDoorsTimezonesAndClearanceLinks()
        Using host As New PluginHost()
            ' Link type 3: the Office is the Office Door's second zone only.
            host.EditStore(Sub(ds) ds.Tables("DoorAreaLink").Select("ObjectID = 8003")(0)("LinkType") = 3)
            Dim dm = host.Start()
            Assert.True(dm.UpdatePartialTables(dm))
            Assert.Equal("3001,Lobby;3002,Office", host.Text("SELECT external_id, name FROM zones ORDER BY 1"))
            Assert.Equal("7001,Front Door In;7002,Front Door Out;7003,Office Door In;7004,Office Door Out", host.Text("SELECT external_id, name FROM readers ORDER BY 1"))
            ' The columns are id, name, zone 1, zone 2, entry reader and exit reader. The Front
            ' Door has an empty zone 1.
            Assert.Equal("4001,Front Door,,Lobby,7001,7002;4002,Office Door,Lobby,Office,7003,7004",
                host.Text("SELECT d.external_id, d.name, z1.name, z2.name, r1.external_id, r2.external_id FROM doors d LEFT JOIN zones z1 ON z1.id = d.zone_1_id " &
                           "LEFT JOIN zones z2 ON z2.id = d.zone_2_id LEFT JOIN readers r1 ON r1.id = d.external_entry_reader_id LEFT JOIN readers r2 ON r2.id = d.external_exit_reader_id ORDER BY 1"))
            ' The day mask starts with Sunday, so 0111110 means Monday to Friday, and the times
            ' are compared as hours and minutes only.
            Assert.Equal("10001,Office Hours,11001,0111110,09:00,17:00",
                host.Text("SELECT t.external_id, t.name, i.external_id, CONCAT(sunday, monday, tuesday, wednesday, thursday, friday, saturday), " &
                           "DATE_FORMAT(start_time, '%H:%i'), DATE_FORMAT(end_time, '%H:%i') FROM timezone_intervals i JOIN timezones t ON t.id = i.timezone_id"))
            Assert.Equal("All Doors,Lobby;All Doors,Office;Lobby Only,Lobby",
                host.Text("SELECT g.name, z.name FROM groups_zones gz JOIN groups g ON g.id = gz.group_id JOIN zones z ON z.id = gz.zone_id ORDER BY 1, 2"))
            ' Each group-reader link carries a timezone, and Office Hours is the only one in the
            ' sample store.
            Assert.Equal("All Doors,Front Door In,Office Hours;All Doors,Front Door Out,Office Hours;All Doors,Office Door In,Office Hours;All Doors,Office Door Out,Office Hours;" &
                         "Lobby Only,Front Door In,Office Hours;Lobby Only,Front Door Out,Office Hours",
                host.Text("SELECT g.name, r.name, t.name FROM groups_readers gr JOIN groups g ON g.id = gr.group_id JOIN readers r ON r.id = gr.reader_id " &
                           "JOIN timezones t ON t.id = gr.timezone_id ORDER BY 1, 2"))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateTablesPutsTheInnometriksFieldIntoItsUdf()
        Using host As New PluginHost()
            ' Without customFields, only innometriks_field feeds this UDF. Only 1001 and 1002 have
            ' Text1 values, so only they get rows.
            host.Settings.Remove("customFields")
            Dim dm = host.Start("innometriks_field", "Text1")
            Assert.True(dm.UpdateTables(dm))
            Assert.Equal("1001,Engineering;1002,Operations",
                host.Text("SELECT u.external_id, v.value FROM udf_values v JOIN users u ON u.id = v.user_id JOIN udfs f ON f.id = v.udf_id WHERE f.external_id = 'InnometriksFieldToMap' ORDER BY 1"))
        End Using
    End Sub

    <Fact>
    Public Sub GetTableDataFieldsListsTheStoredUdfs()
        Using host As New PluginHost()
            Dim dm = host.Start()
            ' Before any sync the list is empty, so the field names come from the UDFs stored in
            ' the database, not from the settings.
            Assert.Empty(dm.GetTableDataFields(modDataManagerEnums.LISTS.UDFS))
            Assert.True(dm.UpdateTables(dm))
            ' The result is sorted ordinally because the order in which the stored UDFs are
            ' returned is not asserted.
            Assert.Equal({"InnometriksFieldToMap", "Text1", "Text5"}, dm.GetTableDataFields(modDataManagerEnums.LISTS.UDFS).OrderBy(Function(s) s, StringComparer.Ordinal))
        End Using
    End Sub

    <Fact>
    Public Sub UpdatePartialTablesRunsTheSqlImport()
        Using host As New PluginHost()
            ' The source table lives in the test database itself, so the import reads it back
            ' through the same connection string.
            StartWithImport(host, "CREATE TABLE import_src (external_id VARCHAR(20), name VARCHAR(50)); INSERT INTO import_src VALUES ('C9', 'Contractor');",
                        "companies", "SELECT external_id, name FROM import_src")
            Assert.True(host.dm.UpdatePartialTables(host.dm))
            ' Only the imported company is present, so this partial sync stores no companies of
            ' its own.
            Assert.Equal("C9,Contractor", host.Text("SELECT external_id, name FROM companies"))
            ' The connection drops as the zones are read: the import still runs, and the sync still fails.
            AddHandler host.dm.LoggedEvent, Sub(s, sMessage, t)
                                                If sMessage = "Starting zones Sync" Then PluginHost.Disconnect()
                                            End Sub
            ' The handler stays attached to this dm and disconnects on every later zones step.
            Assert.False(host.dm.UpdatePartialTables(host.dm))
        End Using
    End Sub

    <Fact>
    Public Sub PartialImportOfFingerprintsTakesNewerCardsAndUpdates()
        Using host As New PluginHost()
            ' fingerprints already holds card 5, stamped later than source card 3 and earlier than
            ' source card 4.
            StartWithImport(host, "CREATE TABLE fp_src (cardId INT, lastUpdate DATETIME); INSERT INTO fingerprints (external_id, created_at) VALUES ('5', '2026-01-10 10:00:30');" &
                        "INSERT INTO fp_src VALUES (6, '2026-01-01 00:00:00'), (3, '2026-01-10 10:00:10'), (4, '2026-01-13 09:00:00');",
                        "fingerprints", "SELECT cardId AS external_id, lastUpdate AS created_at FROM fp_src")
            Assert.True(host.dm.UpdatePartialTables(host.dm))
            ' Card 3 has a lower id and an earlier time than the stored card 5, so it is skipped.
            ' Card 6 has a higher id, and card 4 has a later time, so both are taken.
            Assert.Equal("4;5;6", host.Text("SELECT external_id FROM fingerprints ORDER BY 1"))
        End Using
    End Sub
End Class
