Imports SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
Imports SoftwareHouse.NextGen.Common.SecurityObjects
Imports Xunit

Public Class SyncRuleTests
    ''' <summary>
    ''' This looks a row up by ObjectID. Indexing (0) throws when nothing matches, so a wrong ID
    ''' fails the test during setup.
    ''' </summary>
    Private Shared Function Row(ds As DataSet, sTable As String, iID As Integer) As DataRow
        Return ds.Tables(sTable).Select("ObjectID = " & iID)(0)
    End Function

    ''' <summary>
    ''' The row is removed outright, so the store file that EditStore writes next no longer holds
    ''' that record.
    ''' </summary>
    Private Shared Sub Drop(ds As DataSet, sTable As String, iID As Integer)
        ds.Tables(sTable).Rows.Remove(Row(ds, sTable, iID))
    End Sub

    <Fact>
    Public Sub BadgeNumberComesFromChuidOrCardNumber()
        Using host As New PluginHost()
            ' Credential 2002's card number is set to 777, which is expected to appear only once
            ' CHUID badges are turned off.
            host.EditStore(Sub(ds) Row(ds, "Credential", 2002)("CardNumber") = 777)
            ' Value returns Nothing when no badge row has that external_id.
            Dim badgeNo = Function(id As String) host.Value("SELECT badge_no FROM badges WHERE external_id = '" & id & "'")
            ' CHUID 00004455667788, CHUIDFormat 2 of length 8
            Assert.True(host.Start("use_chuid_badge", "True", "trim_chuid", "True").UpdateTables(host.dm))
            ' With trim_chuid on, the expected badge is the CHUID digits without their leading
            ' zeros: 00004455667788 becomes 4455667788.
            Assert.Equal("4455667788", badgeNo("2002"))
            Assert.Equal("12345", badgeNo("2001"))
            ' Start keeps earlier changes in host.Settings, so use_chuid_badge is still True here
            ' and only trim_chuid changes.
            Assert.True(host.Start("trim_chuid", "False").UpdateTables(host.dm))
            ' Without trimming, the expected value is the last 8 of the 14 CHUID digits, 55667788,
            ' which matches the format length of 8.
            Assert.Equal("55667788", badgeNo("2002"))
            Assert.True(host.Start("use_chuid_badge", "False").UpdateTables(host.dm))
            ' With CHUID badges off, the badge number comes from CardNumber and picks up the 777
            ' set in the store edit.
            Assert.Equal("777", badgeNo("2002"))
        End Using
    End Sub

    <Fact>
    Public Sub BadgeInvalidReasonAndDates()
        Using host As New PluginHost()
            host.EditStore(Sub(ds)
                               ' Credential 2001 has both the Stolen flag and a past expiration
                               ' date, yet the expected reason is Stolen, so that flag outranks
                               ' Expired.
                               Row(ds, "Credential", 2001)("Stolen") = True
                               Row(ds, "Credential", 2001)("ExpirationDateTime") = #2020-01-01#
                               ' A badge whose Lost flag can't be read is left out.
                               Row(ds, "Credential", 2002)("Lost") = DBNull.Value
                           End Sub)
            Assert.True(host.Start().UpdateTables(host.dm))
            ' 2002 is absent from the list, so a badge whose Lost flag is DBNull gets no row at
            ' all. 2003 to 2006 carry their reasons unchanged from the sample store.
            Assert.Equal("2001:Stolen;2003:Disabled;2004:Lost;2005:Expired;2006:Not Active Yet",
                         host.Text("SELECT CONCAT(external_id, ':', invalid) FROM badges ORDER BY external_id"))
            ' 2006 is Not Active Yet because its activation lies ahead, and both of its dates must
            ' be stored unchanged as midnight datetimes.
            Assert.Equal("2099-01-01 00:00:00/2099-12-31 00:00:00",
                         host.Value("SELECT CONCAT(activation_date, '/', expiration_date) FROM badges WHERE external_id = '2006'"))
        End Using
    End Sub

    <Fact>
    Public Sub RemovedRecordsAreDeletedOnlyAfterACompleteCollection()
        Using host As New PluginHost()
            ' A first full sync fills the tables, so the records dropped afterwards have rows that
            ' could be marked deleted.
            Assert.True(host.Start().UpdateTables(host.dm))
            host.EditStore(Sub(ds)
                               ' One record is dropped from each of three kinds, person,
                               ' credential and area, so deletion can be checked per table.
                               Drop(ds, "Personnel", 1004)
                               Drop(ds, "Credential", 2001)
                               Drop(ds, "Area", 3002)
                           End Sub)
            ' The connection drops as the zones are read: the server answers with a fault.
            Dim dm = host.Start()
            ' Disconnect points the shared client connection at an unreachable address, so the
            ' zone read that follows this log message faults.
            AddHandler dm.LoggedEvent, Sub(s, sMessage, t)
                                           If sMessage = "Starting zones Sync" Then PluginHost.Disconnect()
                                       End Sub
            ' After the failed run no zone has deleted_at set, so area 3002's absence is not
            ' treated as a removal while the read is incomplete.
            Assert.False(dm.UpdatePartialTables(dm))
            Assert.Equal("", host.Text("SELECT external_id FROM zones WHERE deleted_at IS NOT NULL"))
            ' The fresh plug-in succeeds without host.Connect, so UpdatePartialTables connects on
            ' its own. A complete run now marks area 3002 deleted.
            Assert.True(host.Start().UpdatePartialTables(host.dm))
            Assert.Equal("3002", host.Text("SELECT external_id FROM zones WHERE deleted_at IS NOT NULL"))
            ' Users and badges are checked only after the full sync, which must mark the dropped
            ' person 1004 and credential 2001 deleted.
            Assert.True(host.dm.UpdateTables(host.dm))
            Assert.Equal("1004", host.Text("SELECT external_id FROM users WHERE deleted_at IS NOT NULL"))
            Assert.Equal("2001", host.Text("SELECT external_id FROM badges WHERE deleted_at IS NOT NULL"))
        End Using
    End Sub

    <Fact>
    Public Sub IgnoredDisabledPersonnelStayOut()
        Using host As New PluginHost()
            ' Person 1003, the disabled person in the sample store, must never enter users while
            ' ignore_disabled_personnel is set.
            Assert.True(host.Start("ignore_disabled_personnel", "True").UpdateTables(host.dm))
            Assert.Equal("1001;1002;1004", host.Text("SELECT external_id FROM users ORDER BY external_id"))
            ' The one page holds every enabled person, so those no longer on the server are deleted.
            host.EditStore(Sub(ds) Drop(ds, "Personnel", 1004))
            ' dm is reused with the same settings. Dropping 1004 marks it deleted, and 1003, which
            ' was never stored, has no row to touch.
            Assert.True(host.dm.UpdateTables(host.dm))
            Assert.Equal("1004", host.Text("SELECT external_id FROM users WHERE deleted_at IS NOT NULL"))
        End Using
    End Sub

    <Fact>
    Public Sub PaginationBringsEveryPageAndDeletesAcrossPages()
        Using host As New PluginHost()
            ' A page size of 2 splits the four people over two pages, and every one of them must
            ' arrive.
            Assert.True(host.Start("enable_pagination", "True", "pagination_size", "2").UpdateTables(host.dm))
            Assert.Equal("1001;1002;1003;1004", host.Text("SELECT external_id FROM users ORDER BY external_id"))
            host.EditStore(Sub(ds) Drop(ds, "Personnel", 1002))
            ' The dropped 1002 must still be marked deleted while people are read in pages of two,
            ' so the removal check covers the rows of every page.
            Assert.True(host.dm.UpdateTables(host.dm))
            Assert.Equal("1002", host.Text("SELECT external_id FROM users WHERE deleted_at IS NOT NULL"))
        End Using
    End Sub

    <Fact>
    Public Sub LoopThroughGroupsStillBringsMembersAndReaders()
        Using host As New PluginHost()
            ' With loop_through_groups on, the memberships and reader links expected are the same
            ' pairs that the default path stores in
            ' UpdateTablesStoresUsersBadgesCompaniesGroupsAndProfiles.
            Assert.True(host.Start("loop_through_groups", "True").UpdateTables(host.dm))
            ' Only links with deleted_at NULL are counted, so soft-deleted memberships could not
            ' satisfy this.
            Assert.Equal("1001>5001;1002>5001;1004>5002",
                         host.Text("SELECT CONCAT(u.external_id, '>', g.external_id) FROM groups_users x JOIN users u ON u.id = x.user_id " &
                                   "JOIN `groups` g ON g.id = x.group_id WHERE x.deleted_at IS NULL ORDER BY 1"))
            Assert.Equal("5001>7001;5001>7002;5001>7003;5001>7004;5002>7001;5002>7002",
                         host.Text("SELECT CONCAT(g.external_id, '>', r.external_id) FROM groups_readers x JOIN readers r ON r.id = x.reader_id " &
                                   "JOIN `groups` g ON g.id = x.group_id WHERE x.deleted_at IS NULL ORDER BY 1"))
        End Using
    End Sub

    <Fact>
    Public Sub VisitorFieldsFollowPersonnelTypeAndCanHost()
        Using host As New PluginHost()
            ' is_visitor and is_host are concatenated as two digits, so "01" reads as visitor 0
            ' and host 1.
            Dim sSQL As String = "SELECT CONCAT(external_id, ':', is_visitor, is_host, ':', host_id) FROM users ORDER BY external_id"
            Assert.True(host.Start("map_visitor_fields", "True").UpdateTables(host.dm))
            ' Only 1004 is a visitor and only 1001 is a host, while host_id stays -1 for everyone.
            Assert.Equal("1001:01:-1;1002:00:-1;1003:00:-1;1004:10:-1", host.Text(sSQL))
            ' A change the server raises comes with no visitor list; a person without a personnel type is still stored.
            host.Watch()
            ' The person is fetched through the same shared connection that the plug-in uses, so
            ' the plug-in's table watcher sees the persisted change.
            Dim vera As Personnel = ClientServerConnection.Instance.FindObject(GetType(Personnel), "ObjectID=?", 1004)
            vera.SetProperty("PersonnelTypeID", DBNull.Value)
            vera.SetProperty("FirstName", "Veronica")
            ClientServerConnection.Instance.PersistObject(vera)
            ' No sync runs in between, so the new first name must come from the watched change
            ' alone, even though the person now has no personnel type.
            Assert.Equal("Veronica", host.Value("SELECT first_name FROM users WHERE external_id = '1004'"))
            ' Start stops watching before it rebuilds the plug-in, and a full sync with the
            ' mapping off sets both flags back to 0 for everyone.
            Assert.True(host.Start("map_visitor_fields", "False").UpdateTables(host.dm))
            Assert.Equal("1001:00:-1;1002:00:-1;1003:00:-1;1004:00:-1", host.Text(sSQL))
        End Using
    End Sub

    <Fact>
    Public Sub CustomFieldsFillUdfValuesAndUserColumns()
        Using host As New PluginHost()
            ' 1002 gets a Text2 value so that the mapping to the mi column has something to carry.
            host.EditStore(Sub(ds) Row(ds, "Personnel", 1002)("Text2") = "Q")
            ' customFields is a JSON map from a server field to a target. A name ending in (UDF2)
            ' sends Text1 to UDF 2, and a plain name such as mi names a users column.
            Assert.True(host.Start("customFields", "{""Text1"":""Department (UDF2)"",""Text2"":""mi""}").UpdateTables(host.dm))
            ' Operations is 1002's Text1 value in the sample store, now stored as UDF 2.
            Assert.Equal("Operations", host.Value("SELECT v.value FROM udf_values v JOIN users u ON u.id = v.user_id WHERE u.external_id = '1002' AND v.udf_id = 2"))
            Assert.Equal("Q", host.Value("SELECT mi FROM users WHERE external_id = '1002'"))
        End Using
    End Sub

    <Fact>
    Public Sub ThumbnailStandsInWhenImagesFailAndNoImagesTurnsPicturesOff()
        Using host As New PluginHost()
            ' The stored bytes are compared as arrays, because Assert.Equal checks byte arrays
            ' element by element.
            Dim picture = Function(id As String) host.Value("SELECT picture FROM pictures WHERE external_id = '" & id & "'")
            host.EditStore(Sub(ds)
                               ' The Images row and the portrait hold different bytes, so each
                               ' assertion shows which source was stored.
                               Row(ds, "Images", 9001)("Image") = New Byte() {7}
                               Row(ds, "Personnel", 1001)("PrimaryPortrait") = New Byte() {1, 2, 3}
                           End Sub)
            ' 1001's primary image wins over its thumbnail.
            Assert.True(host.Start().UpdateTables(host.dm))
            Assert.Equal(New Byte() {7}, picture("1001"))
            ' The Images lookup fails.
            host.EditStore(Sub(ds) ds.Tables.Remove("Images"))
            ' With the whole Images table gone, the sync still succeeds and falls back to the
            ' portrait bytes {1, 2, 3}.
            Assert.True(host.dm.UpdateTables(host.dm))
            Assert.Equal(New Byte() {1, 2, 3}, picture("1001"))
            ' The portrait changes to {9}, but with no_images on, the stored picture must stay {1,
            ' 2, 3}.
            host.EditStore(Sub(ds) Row(ds, "Personnel", 1001)("PrimaryPortrait") = New Byte() {9})
            Assert.True(host.Start("no_images", "True").UpdateTables(host.dm))
            Assert.Equal(New Byte() {1, 2, 3}, picture("1001"))
        End Using
    End Sub
End Class
