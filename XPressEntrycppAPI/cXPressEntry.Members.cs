/*
 * Keeps per-panel lists of reader ids that went online or offline and updates them from
 * reader-stream events. markReader parses a panel:reader id and, under the instance lock, adds the
 * reader to one panel's list and takes it out of the other. The disconnect handler marks the
 * reader itself offline. For a handheld, it also marks its door's entry and exit readers offline
 * once no other connected reader serves that door. GetApi creates the shared service on first use.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Ralvaria.Models;
using XPressEntryAPIServiceInterface;

namespace XPressEntrycppAPI
{
	public partial class cXPressEntry
	{
		static object m_lockLog = new object();

		public static cXPressEntryAPIServiceInterface GetApi()
		{
			// Callers share this one service object. Setting cAPIObject back to null, as the tests
			// do, makes the next call build a fresh one.
			if (cXPressEntry_Instance.cAPIObject == null)
			{
				cXPressEntry_Instance.cAPIObject = new cXPressEntryAPIServiceInterface();
			}
			return cXPressEntry_Instance.cAPIObject;
		}

		public static void LogErrorToFile(string sMsg)
		{
			try
			{
				// The log sits beside this assembly's file. Any failure here, such as a locked
				// file, is swallowed by the empty catch and does not reach the caller.
				string sFile = Path.Combine(Path.GetDirectoryName(typeof(cXPressEntry).Assembly.Location), "XPressEntrycppAPI.log");
				// The lock keeps lines from concurrent callers in this process from interleaving.
				lock (m_lockLog)
				{
					File.AppendAllText(sFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " " + sMsg + Environment.NewLine);
				}
			}
			catch (Exception)
			{
			}
		}

		public static void markReaderOnline(string readerExternalId)
		{
			markReader(readerExternalId, _readersGoneOnlineByPanel, _readersGoneOfflineByPanel);
		}

		public static void markReaderOffline(string readerExternalId)
		{
			markReader(readerExternalId, _readersGoneOfflineByPanel, _readersGoneOnlineByPanel);
		}

		//xpressentry reader ids are formatted as <panelid>:<readerid>; only panels already tracked are touched
		static void markReader(string readerExternalId, Dictionary<int, List<int>> addTo, Dictionary<int, List<int>> removeFrom)
		{
			// For example, "1:3" gives panel 1, reader 3. Strings such as "1", "1:3:4" or "x:3"
			// fail the check below and change nothing.
			string[] ids = readerExternalId.Split(':');
			int iPanelID, iReaderID;
			if (ids.Length != 2 || !int.TryParse(ids[0], out iPanelID) || !int.TryParse(ids[1], out iReaderID))
			{
				return;
			}

			lock (m_lockInstance)
			{
				List<int> list;
				// A panel with no list in addTo is skipped, and the Contains check keeps a reader
				// from being listed twice.
				if (addTo.TryGetValue(iPanelID, out list) && !list.Contains(iReaderID))
				{
					list.Add(iReaderID);
				}
				// Removal runs even when the add was skipped, so the reader always leaves the
				// opposite list if that panel has one.
				if (removeFrom.TryGetValue(iPanelID, out list))
				{
					list.Remove(iReaderID);
				}
			}
		}

		public static unsafe void XPECPPAPI_localReaderStreamDisconnected(string guid)
		{
			// A guid can match a fixed reader, a handheld, or neither, so both lookups run.
			ReaderData rdr = findReaderByGuid(guid);
			if (rdr != null)
			{
				markReaderOffline(rdr.external_id);
			}

			// A handheld's door stays online while another connected reader is assigned to it.
			ReaderData hdr = findHandheldReaderByGuid(guid);
			if (hdr != null)
			{
				DoorData door = findDoorById(hdr.door_id);
				if (door != null)
				{
					int iDoorsMatching = 0;
					// The count is written back through the pointer, which is why the method is
					// unsafe. In the tests, h1 and h2 both sit at door 10: dropping h1 leaves
					// readers 1 and 2 online, and dropping h2 then marks both offline.
					getNumberConnectedReadersAssignedtoDoor(door.id, guid, &iDoorsMatching);
					if (iDoorsMatching == 0)
					{
						// The door's entry and exit reader ids are looked up as reader ids, and a
						// reader that isn't found is skipped.
						ReaderData dor_in_reader = findReaderById(door.external_entry_reader_id);
						ReaderData dor_out_reader = findReaderById(door.external_exit_reader_id);

						if (dor_in_reader != null)
						{
							markReaderOffline(dor_in_reader.external_id);
						}

						if (dor_out_reader != null)
						{
							markReaderOffline(dor_out_reader.external_id);
						}
					}
				}
			}
		}
	}
}
