/*
 * Keeps process-wide cached lists of doors, readers, handhelds and connected reader streams, each
 * guarded by its own lock object, and answers lookups against them. FillAPIDoorsAndReaders reloads
 * these lists from the API object for one panel. It then replays each connected stream through the
 * door-change path, so streams are linked to the freshly loaded doors. Stream connect, disconnect
 * and door-change events arrive on the instance handlers, which update the connected list and, on
 * connect, mark the affected entry and exit readers online through markReaderOnline. Per-panel
 * online and offline lists are created lazily, and the first request for an unseen panel starts
 * its connection.
 */
using System;
using System.Collections.Generic;
using Ralvaria.Utilities;
using Ralvaria.Models;
using XPressEntryAPIServiceInterface;

namespace XPressEntrycppAPI
{
	public partial class cXPressEntry
	{
		public static bool bDebugging = false;

		public cXPressEntryAPIServiceInterface cAPIObject;

		/// <summary>
		/// Private, so instances come only from inside the class, such as cXPressEntry_Instance
		/// below.
		/// </summary>
		private cXPressEntry()
		{
		}

#region Thread Safe Data Storage

		//gains exclusive access to doors
		//must be locked before accessessing doors
		public static object m_lockDoors = new object();
		/// <summary>
		/// Null until the first FillAPIDoorsAndReaders; every door lookup returns null while it is
		/// null.
		/// </summary>
		public static List<DoorData> doors = null;



		//gains exclusive access to readers
		//must be locked before accessessing readers
		public static object m_lockReaders = new object();
		/// <summary>
		/// Unlike the other lists, a reload replaces only the entries of the panel being filled, so
		/// this can hold readers from several panels at once.
		/// </summary>
		public static List<ReaderData> readers = null;



		//gains exclusive access to readerstreams
		//must be locked before accessessing connected readers
		public static object m_lockConnectedReaders = new object();
		/// <summary>
		/// cppReaderStreamConnected adds to this list only when it is non-null, so streams that
		/// connect before the first fill are not kept; a fill replaces it with the API's current
		/// list.
		/// </summary>
		public static List<ReaderData> connectedReaders = null;



		//gains exclusive access to handhelds
		//must be locked before accessessing handhelds
		public static object m_lockHandhelds = new object();
		public static List<ReaderData> handhelds = null;





		//gains exclusive access to class instance
		public static object m_lockInstance = new object();
		/// <summary>
		/// Its lock object m_lockInstance also guards panelList and both per-panel dictionaries
		/// below.
		/// </summary>
		public static cXPressEntry cXPressEntry_Instance = new cXPressEntry();

		/// <summary>
		/// Panels whose connection has been started; whichever of the online or offline getters
		/// sees a panel first adds it here.
		/// </summary>
		public static List<int> panelList = new List<int>();
		public static Dictionary<int, List<int>> _readersGoneOnlineByPanel = new Dictionary<int, List<int>>();
		public static Dictionary<int, List<int>> _readersGoneOfflineByPanel = new Dictionary<int, List<int>>();


#endregion

#region Readers and Doors Aggregation

		//Returns a door by its id
		public static DoorData findDoorById(int id)
		{
			
			// Linear scan under the doors lock: the first door with a matching id wins, and null
			// comes back when none matches.
			DoorData foundDoor = null;
			
			lock (m_lockDoors)
			{
				if (doors == null)
				{
					return null;
				}

				for (int x = 0; x < doors.Count; x++)
				{
					if (doors[x].id == id)
					{
						foundDoor = doors[x];
						break;
					}
				}

				if (foundDoor != null)
				{

					System.Diagnostics.Debug.WriteLine("findDoorById Success " + foundDoor.id + " name: " + foundDoor.name);
					
				}
				else { System.Diagnostics.Debug.WriteLine("findDoorById Failure " + id); }
			}
			
			
			return foundDoor;
		}
		
		//Returns the door by checking the entry and exit readers for the door to find a match
		public static DoorData findDoorByEntryOrExitReaderId(int id)
		{
			
			DoorData foundDoor = null;
			
			lock (m_lockDoors)
			{
				if (doors == null)
				{
					return null;
				}

				for (int x = 0; x < doors.Count; x++)
				{

					// Either reader slot counts, so a reader id used on two doors resolves to
					// whichever door comes first in the list.
					if (doors[x].external_entry_reader_id == id || doors[x].external_exit_reader_id == id)
					{
						foundDoor = doors[x];
						break;
					}
				}

				if (foundDoor != null)
				{
					System.Diagnostics.Debug.WriteLine("findDoorByEntryOrExitReaderId Success door_id:" + foundDoor.id + " Reader ID:" + id);
				}
				else { System.Diagnostics.Debug.WriteLine("findDoorByEntryOrExitReaderId Failure " + id); }
			}
			
			return foundDoor;
		}



		//Returns Reader by its id
		public static ReaderData findReaderById(int id)
		{
			
			ReaderData foundReader = null;
			lock (m_lockReaders)
			{
				if (readers == null)
				{
					return null;
				}

				for (int x = 0; x < readers.Count; x++)
				{
					if (readers[x].id == id)
					{
						foundReader = readers[x];
						break;
					}
				}

				if (foundReader != null)
				{
					System.Diagnostics.Debug.WriteLine("findReaderById Success " + id + "(" + foundReader.external_id + ") name: " + foundReader.name);
				}
			}
			
			
			return foundReader;
		}




		//Returns Reader by its GUID
		public static ReaderData findReaderByGuid(string guid)
		{
			
			ReaderData foundReader = null;
			
			lock (m_lockReaders)
			{
				if (readers == null)
				{
					return null;
				}

				for (int x = 0; x < readers.Count; x++)
				{
					// String == compares by value, so any equal guid text matches, not just the
					// same string object.
					if (readers[x].guid == guid)
					{
						foundReader = readers[x];
						break;
					}
				}

				if (foundReader != null)
				{
					System.Diagnostics.Debug.WriteLine("findReaderByGuid Success " + foundReader.external_id);
				}
			}
			
			
			return foundReader;
		}

		//Get how many readers that are connected are still connected to the same door they originally were paired with 
		public static unsafe void getNumberConnectedReadersAssignedtoDoor(int doorId, string guid, int* iDoorsMatching)
		{
			
			// The result goes through a caller-supplied pointer that is set to zero only when no
			// list exists; otherwise it is only incremented, so the caller must zero it first.
			lock (m_lockConnectedReaders)
			{
				if (connectedReaders == null)
				{
					*iDoorsMatching = 0;
					return;
				}

				//Get how many readers that are connected are still connected to the same door they originally were paired with 
				for (int x = 0; x < connectedReaders.Count; x++)
				{
					// Example: streams A and B on door 5 and C on door 7, called with door 5 and
					// guid A, adds 1, for B only.
					if (connectedReaders[x].guid.Equals(guid) == false)// dont count the same hander
					{
						ReaderData connectedReader = connectedReaders[x];
						if (connectedReader != null && connectedReader.door_id == doorId)
						{
							(*iDoorsMatching)++;
						}
					}
				}
			}
			
			
		}


		//Returns Handheld Reader by its GUID
		public static ReaderData findHandheldReaderByGuid(string guid)
		{
			
			ReaderData foundReader = null;
			
			lock (m_lockHandhelds)
			{
				if (handhelds == null)
				{
					return null;
				}

				for (int x = 0; x < handhelds.Count; x++)
				{
					if (handhelds[x].guid == guid)
					{
						foundReader = handhelds[x];
						break;
					}
				}

				if (foundReader != null)
				{
					System.Diagnostics.Debug.WriteLine("findHandheldReaderByGuid Success " + foundReader.guid);
				}
				else { System.Diagnostics.Debug.WriteLine("findHandheldReaderByGuid Failed "); }
			}
			
			
			return foundReader;
		}
#endregion


#region UI

		//Track which connected readers have been marked as online
		public static List<int> GetReadersGoneOnlineByPanel(int iPanelID)
		{
			
			// Three outcomes: an existing list is returned as the same object, so later changes
			// show through; a panel already in panelList gets a new empty list without connecting;
			// an unseen panel is registered and Module1.XPEAPI_Connect is called while this lock
			// is still held.
			lock (m_lockInstance)
			{
				if (_readersGoneOnlineByPanel.ContainsKey(iPanelID))
				{
					return _readersGoneOnlineByPanel[iPanelID];
				}

				List<int> olist = new List<int>();

				if (panelList.Contains(iPanelID) == true) //this panel has already been loaded so build the collection
				{
					_readersGoneOnlineByPanel.Add(iPanelID, olist);

					System.Diagnostics.Debug.WriteLine("Added New OnlineList for PanelID:" + iPanelID);
					LogErrorToFile("Added New OnlineList for PanelID:" + iPanelID);
					return olist;
				}

				System.Diagnostics.Debug.WriteLine("Panel was NOT in OnlineList:" + iPanelID);
				LogErrorToFile("Panel was NOT in OnlineList:" + iPanelID);


				// Registering the panel before connecting means the offline getter for this panel
				// will only build its list and not connect again.
				panelList.Add(iPanelID);
				_readersGoneOnlineByPanel.Add(iPanelID, olist);


				Module1.XPEAPI_Connect(iPanelID);


				return olist;
			}

		}

		//Track which connected readers have been marked as offline
		public static List<int> GetReadersGoneOfflineByPanel(int iPanelID)
		{
			
			lock (m_lockInstance)
			{
				// Mirrors GetReadersGoneOnlineByPanel on the offline dictionary; the two share
				// panelList, so the connect happens once per panel, whichever getter runs first.
				if (_readersGoneOfflineByPanel.ContainsKey(iPanelID))
				{
					return _readersGoneOfflineByPanel[iPanelID];
				}

				List<int> olist = new List<int>();

				if (panelList.Contains(iPanelID) == true) //this panel has already been loaded 
				{
					_readersGoneOfflineByPanel.Add(iPanelID, olist);
					System.Diagnostics.Debug.WriteLine("Added New OfflineList for PanelID:" + iPanelID);
					LogErrorToFile("Added New OfflineList for PanelID:" + iPanelID);
					return olist;
				}


				LogErrorToFile("Panel was NOT in OfflineList : " + iPanelID);
				System.Diagnostics.Debug.WriteLine("Panel was NOT in OfflineList:" + iPanelID);
				panelList.Add(iPanelID);
				_readersGoneOfflineByPanel.Add(iPanelID, olist);


				Module1.XPEAPI_Connect(iPanelID);


				return olist;
			}

		}
#endregion


#region Reader and Readerstream Matching

		public static void XPECPPAPI_localReaderDoorChanged(ReaderData rdr)
		{
			
			bool found = false;

			// The disconnect handler runs while every list still holds the old door_id, and the
			// connect handler runs last with the new one.
			XPECPPAPI_localReaderStreamDisconnected(rdr.guid);
			
			lock (m_lockReaders)
			{
				// There is no break, so every reader entry with this id is updated; readers,
				// handhelds and connectedReaders must all be loaded before this runs.
				for (int i = 0; i < readers.Count; i++)
				{
					if (readers[i].id == rdr.id)
					{
						System.Diagnostics.Debug.WriteLine("localReaderDoorChanged Updated Door for Reader " + readers[i].external_id + " to door_id:" + rdr.door_id);
						readers[i].door_id = rdr.door_id;
					}
				}
			}
			
			lock (m_lockHandhelds)
			{
				for (int i = 0; i < handhelds.Count; i++)
				{
					if (handhelds[i].id == rdr.id)
					{
						System.Diagnostics.Debug.WriteLine("localReaderDoorChanged Updated Door for Handheld " + handhelds[i].guid + " to door_id:" + rdr.door_id);
						handhelds[i].door_id = rdr.door_id;
					}
				}
			}
			
			lock (m_lockConnectedReaders)
			{
				for (int i = 0; i < connectedReaders.Count; ++i)
				{
					if (connectedReaders[i].id == rdr.id)
					{
						found = true;
						connectedReaders[i].door_id = rdr.door_id;

						System.Diagnostics.Debug.WriteLine("localReaderDoorChanged Updated Door for Connected Reader " + connectedReaders[i].guid + " to door_id:" + rdr.door_id);

						break;
					}
				}
			}
			
			// Only a reader that has a live stream is reported connected again, now against its
			// new door.
			if (found == true)
			{
				XPECPPAPI_localReaderStreamConnected(rdr.guid);
			}
		}

		public static void XPECPPAPI_localReaderStreamConnected(string guid)
		{
			// A guid can match both a fixed reader, which is marked online directly, and a
			// handheld, whose door's entry and exit readers are marked online instead.
			ReaderData rdr = findReaderByGuid(guid); //the entry or exit reader for door was online
			if (rdr != null)
			{
				markReaderOnline(rdr.external_id);

			}

			ReaderData hdr = findHandheldReaderByGuid(guid); //handheld reader for door was online
			if (hdr != null)
			{
				// Each lookup takes and releases its own lock, so the door and its two readers are
				// read as separate snapshots.
				DoorData door = findDoorById(hdr.door_id);
				if (door != null)
				{

					ReaderData dor_in_reader = findReaderById(door.external_entry_reader_id);
					ReaderData dor_out_reader = findReaderById(door.external_exit_reader_id);

					if (dor_in_reader != null)
					{
						markReaderOnline(dor_in_reader.external_id);
					}

					if (dor_out_reader != null)
					{
						markReaderOnline(dor_out_reader.external_id);
					}

				}
			}
		}
#endregion


		/// <summary>
		/// Reload all the Reader and Door Data from the API
		/// </summary>
		public static int FillAPIDoorsAndReaders(int iPanelID, ref string sErr)
		{
			// Takes all four locks in this order; C# locks are reentrant, so the door-change
			// replay below can take them again on the same thread.
			lock (m_lockReaders)
			lock (m_lockDoors)
			lock (m_lockHandhelds)
			lock (m_lockConnectedReaders)
			{
				cXPressEntryAPIServiceInterface api = cXPressEntry.GetApi();
				if (doors != null)
				{
					doors.Clear();
					doors = null;
				}




				//need to remove all the connected readers first
				if (handhelds != null)
				{
					handhelds.Clear();
					handhelds = null;
				}

				if (connectedReaders != null)
				{
					connectedReaders.Clear();
					connectedReaders = null;
				}
				
				try
				{
				// Connected streams, doors and handhelds are replaced wholesale from the API; only
				// readers are merged per panel.
				connectedReaders = api.GetConnectedReaderStreams();
				doors = api.GetAllDoors(ref sErr);

				handhelds = api.GetAllHandhelds(ref sErr);
				if (readers != null)
				{
					//Remove only the readers for the passed panel and reload them

					List<ReaderData> readersToRemove = new List<ReaderData>();
					for (int x = 0; x < readers.Count; x++)
					{
						ReaderData rdr = readers[x];
						// The colon keeps panel 3 from matching panel 33: "3:12" is removed when
						// filling panel 3, and "33:1" is kept.
						if (rdr.external_id.StartsWith(iPanelID + ":")) //xpressentry reader ids are formatted as <panelid>:<readerid>
						{
							readersToRemove.Add(rdr);
						}
					}
					// Removal happens in a second pass, so the first loop never changes the list
					// it is indexing.
					for (int x = 0; x < readersToRemove.Count; x++)
					{
						ReaderData rdr = readersToRemove[x];
						readers.Remove(rdr);
					}

					List<ReaderData> newReaders = api.GetExternalReadersForPanel(iPanelID, ref sErr);

					readers.AddRange(newReaders);
				}
				else
				{
					readers = api.GetExternalReadersForPanel(iPanelID, ref sErr);
				}


				// Each replay copies the stream's door_id onto the matching reader and handheld
				// entries and, since the stream is in connectedReaders, reruns the connect path.
				for (int x = 0; x < connectedReaders.Count; x++)
				{
					XPECPPAPI_localReaderDoorChanged(connectedReaders[x]); //connected readers need to link to the door, now that the readers and doors (panel config api) has been loaded

				}
				LogErrorToFile(iPanelID + " API \r\n" + readers.Count + " Readers \r\n" + doors.Count + " Doors \r\n" + handhelds.Count + " Handhelds \r\n" + connectedReaders.Count + " ConnectedReaders \r\n");
				}
				catch (Exception e)
				{

					// Returns 0 on success and -1 on any exception, with sErr then holding the
					// exception message; the API calls may also write sErr by ref.
					sErr = e.Message;

					System.Diagnostics.Debug.WriteLine("Error Filling API Readers and Doors for Panel " + iPanelID + "\r\n" + e.Message);
					return -1;
				}

				return 0;
			}
		}


		/// <summary>
		/// This overload takes a sender plus the reader, as an event handler does, and just
		/// forwards the reader.
		/// </summary>
		public void cppReaderStreamConnected(object sender, ReaderData rdr)
		{
			this.cppReaderStreamConnected(rdr);
		}
		
		public void cppReaderStreamConnected(ReaderData rdr)
		{
			try
			{
				LogErrorToFile("cppReaderStreamConnected:" + rdr.name);
				System.Diagnostics.Debug.WriteLine("cppReaderStreamConnected:" + rdr.name);

				
				// The lock covers only the if: when connectedReaders is still null the stream is
				// not stored, yet its readers are still marked online below.
				lock (m_lockConnectedReaders)
				if (connectedReaders != null)
				{
					connectedReaders.Add(rdr);
				}
				
				XPECPPAPI_localReaderStreamConnected(rdr.guid);
			}
			catch (Exception e)
			{
				LogErrorToFile("cppReaderStreamConnected Error:" + e.Message + "\r\n" + e.StackTrace);
			}
			
			
		}

		public void cppReaderStreamDisconnected(object sender, ReaderData rdr)
		{
			this.cppReaderStreamDisconnected(rdr);
		}
		
		public void cppReaderStreamDisconnected(ReaderData rdr)
		{
			try
			{

				System.Diagnostics.Debug.WriteLine("cppReaderStreamDisconnected:" + rdr.name);
				// The local disconnect handling runs before the stream is removed from
				// connectedReaders.
				XPECPPAPI_localReaderStreamDisconnected(rdr.guid);
				int rdrIndex = -1;
				lock (m_lockConnectedReaders)
				{
					// Only the first entry with this id is removed; an unknown id returns without
					// changing the list.
					for (int x = 0; x < connectedReaders.Count; x++)
					{
						if (connectedReaders[x].id == rdr.id)
						{
							rdrIndex = x;
							break;
						}
					}
					if (rdrIndex == -1)
					{
						return;
					}
					connectedReaders.RemoveAt(rdrIndex);
				}
			}
			catch (Exception e)
			{
				LogErrorToFile("cppReaderStreamDisconnected Error:" + e.Message + "\r\n" + e.StackTrace);
			}
			
		}




		public void cppReaderDoorChanged(object sender, ReaderData rdr)
		{
			cppReaderDoorChanged(rdr);
		}
		public void cppReaderDoorChanged(ReaderData rdr)
		{
			
			// Exceptions from the door-change path are logged here rather than passed back to the
			// caller.
			try
			{
				LogErrorToFile("cppReaderDoorChanged:" + rdr.name);
				XPECPPAPI_localReaderDoorChanged(rdr);

			}
			catch (Exception e)
			{
				LogErrorToFile("cppReaderDoorChanged Error:" + e.Message + "\r\n" + e.StackTrace);
			}
			
		}
	}
}
