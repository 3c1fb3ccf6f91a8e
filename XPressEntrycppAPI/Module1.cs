/*
 * Connects one panel: it ties the API service's reader-stream and door events to the singleton's
 * handlers, then loads that panel's doors and readers and logs a load that returns -1.
 */
using XPressEntryAPIServiceInterface;

namespace XPressEntrycppAPI
{
	public static class Module1
	{
		static cXPressEntryAPIServiceInterface m_hookedApi = null;

		public static void XPEAPI_Connect(int iPanelID)
		{
			cXPressEntryAPIServiceInterface api = cXPressEntry.GetApi();
			// Comparing with the last hooked service stops repeat calls from subscribing twice. It
			// still hooks again when GetApi has built a new service.
			if (m_hookedApi != api)
			{
				cXPressEntry inst = cXPressEntry.cXPressEntry_Instance;
				api.ReaderStreamConnected += inst.cppReaderStreamConnected;
				api.ReaderStreamDisconnected += inst.cppReaderStreamDisconnected;
				api.ReaderDoorChanged += inst.cppReaderDoorChanged;
				m_hookedApi = api;
			}

			string sErr = "";
			if (cXPressEntry.FillAPIDoorsAndReaders(iPanelID, ref sErr) == -1)
			{
				cXPressEntry.LogErrorToFile("XPEAPI_Connect Panel " + iPanelID + " Error:" + sErr);
			}
		}
	}
}
