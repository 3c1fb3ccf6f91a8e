/*
 * Plays the caller for panel 1. It builds two doors, four fixed readers with external ids 1:1 to
 * 1:4, and a handheld at the Front door. It then connects, moves and disconnects the handheld,
 * printing the panel's online and offline lists after each step.
 */
using System;
using System.Collections.Generic;
using Ralvaria.Models;
using XPressEntryAPIServiceInterface;
using XPressEntrycppAPI;

// Does the C++ caller's part: serves panel 1 and reads its online and offline lists.
static class Program
{
	static List<int> online, offline;

	static void Print(string step)
	{
		Console.WriteLine(step + ": online [" + string.Join(", ", online) + "] offline [" + string.Join(", ", offline) + "]");
	}

	static void Main()
	{
		cXPressEntryAPIServiceInterface api = cXPressEntry.GetApi();
		api.Doors.Add(new DoorData { id = 1, name = "Front", external_entry_reader_id = 1, external_exit_reader_id = 2 });
		api.Doors.Add(new DoorData { id = 2, name = "Back", external_entry_reader_id = 3, external_exit_reader_id = 4 });
		for (int i = 1; i <= 4; i++)
		{
			api.Readers.Add(new ReaderData { id = i, external_id = "1:" + i, name = "Reader " + i, guid = "reader-" + i });
		}
		ReaderData handheld = new ReaderData { id = 100, name = "Handheld", guid = "handheld-1", door_id = 1 };
		api.Handhelds.Add(handheld);

		// These lists are fetched once and printed after each event, so what Print shows depends
		// on the handlers changing these same lists in place.
		online = cXPressEntry.GetReadersGoneOnlineByPanel(1);
		offline = cXPressEntry.GetReadersGoneOfflineByPanel(1);

		api.ConnectReaderStream(handheld);
		Print("Handheld connected at Front");
		// The test with the same layout expects online to hold 3 and 4 and offline to hold 1 and 2
		// after this move.
		api.ChangeReaderDoor(handheld.guid, 2);
		Print("Handheld moved to Back");
		api.DisconnectReaderStream(handheld.guid);
		Print("Handheld disconnected");
	}
}
