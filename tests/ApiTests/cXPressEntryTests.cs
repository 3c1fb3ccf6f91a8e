/*
 * Checks the panel cache, the door and reader lookups, and online/offline tracking, each against a
 * fresh API service and emptied static caches.
 */
using System.Collections.Generic;
using System.Linq;
using Ralvaria.Models;
using XPressEntryAPIServiceInterface;
using XPressEntrycppAPI;
using Xunit;

public class cXPressEntryTests
{
	cXPressEntryAPIServiceInterface api;

	// xunit makes a new instance for each test: reset the static caches and the API service.
	public cXPressEntryTests()
	{
		cXPressEntry.doors = null;
		cXPressEntry.readers = null;
		cXPressEntry.handhelds = null;
		cXPressEntry.connectedReaders = null;
		cXPressEntry.panelList.Clear();
		cXPressEntry._readersGoneOnlineByPanel.Clear();
		cXPressEntry._readersGoneOfflineByPanel.Clear();
		// Nulling cAPIObject makes GetApi build a new service, so doors, readers and handhelds
		// from an earlier test do not carry over.
		cXPressEntry.cXPressEntry_Instance.cAPIObject = null;
		api = cXPressEntry.GetApi();
	}

	static ReaderData Rdr(int id, string externalId, string guid, int doorId = -1)
	{
		return new ReaderData { id = id, external_id = externalId, name = "R" + id, guid = guid, door_id = doorId };
	}

	// Panel 1: door 10 has readers 1 (entry) and 2 (exit), door 20 has 3 and 4; handhelds h1 and h2 sit at door 10.
	void ServePanel()
	{
		api.Doors.Add(new DoorData { id = 10, name = "A", external_entry_reader_id = 1, external_exit_reader_id = 2 });
		api.Doors.Add(new DoorData { id = 20, name = "B", external_entry_reader_id = 3, external_exit_reader_id = 4 });
		for (int i = 1; i <= 4; i++) api.Readers.Add(Rdr(i, "1:" + i, "r" + i));
		// Handhelds have no external id. They are found by guid, and door_id names the door they
		// serve.
		api.Handhelds.Add(Rdr(101, null, "h1", 10));
		api.Handhelds.Add(Rdr(102, null, "h2", 10));
	}

	[Fact]
	public void PanelReloadReplacesOnlyItsReaders()
	{
		api.Readers.Add(Rdr(1, "1:1", "a"));
		api.Readers.Add(Rdr(2, "2:1", "b"));
		// Both panels' lists are requested before the reload. Connect(1) then replaces only panel
		// 1's readers: 2:1 keeps its place and 1:3 is added at the end, while 1:1 is gone.
		cXPressEntry.GetReadersGoneOnlineByPanel(1);
		cXPressEntry.GetReadersGoneOfflineByPanel(2);
		api.Readers[0] = Rdr(3, "1:3", "c");
		Module1.XPEAPI_Connect(1);
		Assert.Equal(new[] { "2:1", "1:3" }, cXPressEntry.readers.Select(r => r.external_id));
	}

	[Fact]
	public void Lookups()
	{
		ServePanel();
		cXPressEntry.GetReadersGoneOnlineByPanel(1);
		Assert.Equal(20, cXPressEntry.findDoorByEntryOrExitReaderId(3).id);
		Assert.Equal(20, cXPressEntry.findDoorByEntryOrExitReaderId(4).id);
		Assert.Null(cXPressEntry.findDoorByEntryOrExitReaderId(5));
		Assert.Equal("1:2", cXPressEntry.findReaderByGuid("r2").external_id);
		Assert.Equal(102, cXPressEntry.findHandheldReaderByGuid("h2").id);
		// Handhelds are kept apart from fixed readers, so findReaderByGuid does not find h2.
		Assert.Null(cXPressEntry.findReaderByGuid("h2"));
	}

	[Fact]
	public void OnlineOfflineTracking()
	{
		ServePanel();
		List<int> online = cXPressEntry.GetReadersGoneOnlineByPanel(1);
		List<int> offline = cXPressEntry.GetReadersGoneOfflineByPanel(1);
		ReaderData h1 = api.Handhelds[0], h2 = api.Handhelds[1];

		api.ConnectReaderStream(h1);
		api.ConnectReaderStream(h2);
		// The lists fetched before the events are the same ones asserted here, so the tracking
		// must update them in place.
		Assert.Equal(new[] { 1, 2 }, online);

		api.DisconnectReaderStream("h1");
		// h2 still serves door 10, so readers 1 and 2 stay online.
		Assert.Equal(new[] { 1, 2 }, online);
		Assert.Empty(offline);

		api.DisconnectReaderStream("h2");
		Assert.Empty(online);
		Assert.Equal(new[] { 1, 2 }, offline);

		api.ConnectReaderStream(h1);
		// Moving the only connected handheld to door 20 brings readers 3 and 4 online and leaves 1
		// and 2 offline.
		api.ChangeReaderDoor("h1", 20);
		Assert.Equal(new[] { 3, 4 }, online);
		Assert.Equal(new[] { 1, 2 }, offline);
	}
}
