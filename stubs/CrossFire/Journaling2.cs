// Stands in for the access-control server's client SDK (a plain in-process stand-in): journal messages.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using SoftwareHouse.CrossFire.Common.ClientInterfaceLayer;
using SoftwareHouse.CrossFire.Common.Core;
using SoftwareHouse.CrossFire.Common.DataServiceLayer;
using SoftwareHouse.CrossFire.Common.EventServer;
using SoftwareHouse.NextGen.Common.LogMessageFormats;
using SoftwareHouse.NextGen.Common.SecurityObjects;

namespace SoftwareHouse.CrossFire.Common.Objects
{
    public enum JournalPartitionRule { ServerPartition }

    /// <summary>Collects one journal message; Send adds it to the JournalLog and tells the message callbacks.</summary>
    public class Journaling2
    {
        readonly Type m_format;
        readonly List<XElement> m_items = new List<XElement>();
        readonly List<XElement> m_tags = new List<XElement>();
        readonly List<XElement> m_codes = new List<XElement>();
        readonly List<object> m_values = new List<object>();
        int m_stateCode;

        public Journaling2(Type formatType)
        {
            m_format = formatType;
        }

        public string MessageType { get; set; }
        public JournalPartitionRule PartitionIDRule { get; set; }
        public DateTime MessageUTC { get; set; }
        public DateTime ServerUTC { get; set; }
        public double MessageLocaleOffset { get; set; }
        public object PrimaryObject { get; set; }
        public string PrimaryObjectName { get; set; }
        public DataServiceObject SecondaryObject { get; set; }
        public string SecondaryObjectName { get; set; }
        public string ApplicationServer { get; set; }

        public void AddMessageItem(string name, string value)
        {
            m_items.Add(new XElement(name, value));
            m_values.Add(value);
        }

        public void AddMessageItem(string xml)
        {
            m_items.Add(XElement.Parse(xml));
            m_values.Add(xml);
        }

        public void AddXmlTag(string tag) => m_tags.Add(new XElement(tag));

        /// <summary>Adds an object under the last tag added.</summary>
        public void AddObject(object guid, object name)
        {
            var o = new XElement("Object", new XAttribute("GUID", Convert.ToString(guid)), new XAttribute("Name", Convert.ToString(name)));
            if (m_tags.Count > 0) m_tags.Last().Add(o);
            else m_tags.Add(o);
        }

        public void SetMessageCode(string codeName, string value, int code)
        {
            m_codes.Add(new XElement(codeName, new XAttribute("Code", code), value));
            if (codeName == "StateCode") m_stateCode = code;
        }

        public ServerResult Send()
        {
            var primary = PrimaryObject as DataServiceObject;
            var log = new JournalLog();
            log.SetProperty("GUID", Guid.NewGuid().ToString());
            log.SetProperty("MessageType", MessageType);
            log.SetProperty("MessageUTC", MessageUTC);
            log.SetProperty("LogType", m_format == typeof(CardAdmitted) ? "Card Admitted" : "Card Rejected");
            log.SetProperty("PrimaryObjectName", PrimaryObjectName);
            log.SetProperty("PrimaryObjectIdentity", primary?.Property("GUID"));
            log.SetProperty("SecondaryObjectIdentity", SecondaryObject?.Property("GUID"));
            log.SetProperty("XmlMessage", new XElement(m_format.Name, m_items, m_tags, m_codes).ToString(SaveOptions.DisableFormatting));
            ServerResult result = ClientServerConnection.Instance.PersistObject(log);
            if (result.Fault == null)
            {
                var e = new MessageProxyEventArgs
                {
                    MessageTime = MessageUTC,
                    MessageType = MessageType,
                    StateCode = m_stateCode,
                    ObjectName = PrimaryObjectName,
                    SecondaryObject = SecondaryObject?.ToDSO(),
                    messages = new List<object>(m_values)
                };
                ClientServerConnection.Instance.Notify(e, typeof(JournalLog).FullName, primary?.ToDSO());
            }
            return result;
        }
    }
}

namespace SoftwareHouse.CrossFire.Common.EventServer
{
    /// <summary>A journal message as the server sends it to message callbacks; sender is the primary object.</summary>
    [Serializable]
    public class MessageProxyEventArgs : EventArgs
    {
        public DateTime MessageTime { get; internal set; }
        public string MessageType { get; internal set; }
        public int StateCode { get; internal set; }
        public string ObjectName { get; internal set; }
        public object SecondaryObject { get; internal set; }
        public List<object> messages { get; internal set; }
    }
}

namespace SoftwareHouse.NextGen.Common.LogMessageFormats
{
    public class CardAdmitted { }

    public class CardRejected { }
}
