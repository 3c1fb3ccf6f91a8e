// Stands in for the access-control server's client SDK (a plain in-process stand-in): the connection and the server's store.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using SoftwareHouse.CrossFire.Common.Core;
using SoftwareHouse.CrossFire.Common.DataServiceLayer;
using SoftwareHouse.NextGen.Common.SecurityObjects;

namespace SoftwareHouse.CrossFire.Common.ClientInterfaceLayer
{
    public enum ClientServerConnectedStatus { NOT_WIRED, WIRED_AND_VALID_CONNECTION, WIRED_AND_VALID_CONNECTION_REAUTH_REQUIRED }

    public enum NotificationReturn { Queue }

    /// <summary>
    /// The connection to the server, which runs in-process: its objects are a DataSet, one table per type
    /// name, loaded from the file named by CROSSFIRE_DATA on connect and written back after each change.
    /// </summary>
    public class ClientServerConnection
    {
        readonly object m_lock = new object();
        readonly List<(Type Args, string TypeName, EventHandler Handler)> m_callbacks = new List<(Type, string, EventHandler)>();
        DataSet m_store;
        string m_path;
        Uri m_uri;

        public static ClientServerConnection Instance { get; } = new ClientServerConnection();

        public bool HeartBeat { get; set; }

        public static ClientServerConnectedStatus IsChannelWired(Uri uri)
        {
            lock (Instance.m_lock)
                return Instance.m_store != null && uri == Instance.m_uri ? ClientServerConnectedStatus.WIRED_AND_VALID_CONNECTION : ClientServerConnectedStatus.NOT_WIRED;
        }

        /// <summary>Connects when the host is this machine and the store file can be read.</summary>
        public bool ChangeUriAndConnect(Uri uri)
        {
            lock (m_lock)
            {
                m_store = null;
                m_uri = null;
                string[] hosts = { "localhost", "127.0.0.1", "::1", Environment.MachineName };
                if (!hosts.Contains(uri.Host.Trim('[', ']'), StringComparer.OrdinalIgnoreCase)) return false;
                string path = Environment.GetEnvironmentVariable("CROSSFIRE_DATA");
                var store = new DataSet();
                try
                {
                    store.ReadXml(path);
                }
                catch (Exception)
                {
                    return false;
                }
                m_store = store;
                m_path = path;
                m_uri = uri;
                return true;
            }
        }

        public object FindCollection(Type type, string where, object[] args = null) => FindCollection(new CollectionCriteria(type, where, args));

        public object FindCollection(CollectionCriteria criteria)
        {
            lock (m_lock)
            {
                DataRow[] rows = Select(criteria.Type, criteria.Where, criteria.Args, out DataTable table, out ServerResult fault);
                if (fault != null) return fault;
                int total = rows.Length;
                if (criteria.PageNumber > 0 && criteria.PageSize > 0)
                    rows = rows.Skip((criteria.PageNumber - 1) * criteria.PageSize).Take(criteria.PageSize).ToArray();
                DataTable page = table.Clone();
                foreach (DataRow r in rows) page.ImportRow(r);
                if (criteria.Columns != null)
                    foreach (DataColumn c in table.Columns)
                        if (!criteria.Columns.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase)) page.Columns.Remove(c.ColumnName);
                return new DataServiceCollection(ServedType(criteria.Type), page, total);
            }
        }

        public object FindObject(Type type, string where, params object[] args)
        {
            lock (m_lock)
            {
                DataRow[] rows = Select(type, where, args, out DataTable table, out ServerResult fault);
                if (fault != null) return fault;
                return rows.Length == 0 ? null : DataServiceObject.Create(ServedType(type), rows[0]);
            }
        }

        /// <summary>Inserts or updates the object's row, keyed by ObjectID; a new object without one gets the next.</summary>
        public ServerResult PersistObject(DataServiceObject obj)
        {
            CoreDSO dso;
            bool created;
            lock (m_lock)
            {
                if (m_store == null) return NotConnected();
                DataTable t = Table(TableName(obj.GetType()));
                object id = obj.Property("ObjectID");
                if (id == null || id is DBNull)
                    obj.SetProperty("ObjectID", t.Rows.Count == 0 ? 1 : Convert.ToInt32(t.Compute("MAX(ObjectID)", null)) + 1);
                DataRow row = FindRow(t, obj.Property("ObjectID"));
                created = row == null;
                if (created) row = t.NewRow();
                foreach (var kv in obj.Values) SetValue(row, kv.Key, kv.Value);
                if (created) t.Rows.Add(row);
                Save();
                dso = new CoreDSO(obj.GetType().FullName, row);
            }
            Notify(created ? new ObjectCreatedEventArgs() : (EventArgs)new ObjectChangedEventArgs(), dso.TypeFullName, dso);
            return new ServerResult();
        }

        public ServerResult UpdateObject(ObjectKey key, string[] propertyNames, object[] values)
        {
            CoreDSO dso;
            lock (m_lock)
            {
                if (m_store == null) return NotConnected();
                DataRow row = FindRow(Table(TableName(key.Type)), key.ObjectID);
                if (row == null) return ServerResult.Failed("Object not found: " + key, "OBJECT_NOT_FOUND");
                for (int i = 0; i < propertyNames.Length; i++) SetValue(row, propertyNames[i], values[i]);
                Save();
                dso = new CoreDSO(key.Type.FullName, row);
            }
            Notify(new ObjectChangedEventArgs(), dso.TypeFullName, dso);
            return new ServerResult();
        }

        /// <summary>Removes the object's row: the server-side operator's action.</summary>
        public ServerResult DeleteObject(DataServiceObject obj)
        {
            CoreDSO dso;
            lock (m_lock)
            {
                if (m_store == null) return NotConnected();
                DataRow row = FindRow(Table(TableName(obj.GetType())), obj.Property("ObjectID"));
                if (row == null) return ServerResult.Failed("Object not found: " + obj.ObjectKey, "OBJECT_NOT_FOUND");
                dso = new CoreDSO(obj.GetType().FullName, row);
                row.Table.Rows.Remove(row);
                Save();
            }
            Notify(new ObjectDeletedEventArgs(), dso.TypeFullName, dso);
            return new ServerResult();
        }

        public object GetSchemaCollection(string typeFullName, string descriptorTypeFullName, string culture)
        {
            lock (m_lock)
            {
                if (m_store == null) return NotConnected();
                var fields = new ObservableDSOCollection();
                foreach (DataRow r in Table(descriptorTypeFullName.Substring(descriptorTypeFullName.LastIndexOf('.') + 1)).Rows)
                    fields.Add(new CoreDSO(descriptorTypeFullName, r));
                return fields;
            }
        }

        public void RegisterTypeClientCallback(Type eventArgsType, string[] typeFullNames, EventHandler handler, NotificationReturn notificationReturn)
        {
            lock (m_lock)
                foreach (string name in typeFullNames ?? new string[] { null }) m_callbacks.Add((eventArgsType, name, handler));
        }

        public void UnregisterClientCallback(Type eventArgsType, string[] typeFullNames, EventHandler handler)
        {
            lock (m_lock)
                m_callbacks.RemoveAll(c => c.Args == eventArgsType && c.Handler == handler && (typeFullNames == null || typeFullNames.Contains(c.TypeName)));
        }

        public void UnregisterClientCallback(Type eventArgsType, EventHandler handler) => UnregisterClientCallback(eventArgsType, null, handler);

        /// <summary>Calls, on this thread, each handler registered for the event-args type and the type name (or all types).</summary>
        internal void Notify(EventArgs e, string typeFullName, object sender)
        {
            List<EventHandler> handlers;
            lock (m_lock)
                handlers = m_callbacks.Where(c => c.Args == e.GetType() && (c.TypeName == null || c.TypeName == typeFullName)).Select(c => c.Handler).ToList();
            foreach (EventHandler h in handlers) h(sender, e);
        }

        // Doors are served as iStarDoor objects from the Door table.
        static string TableName(Type type) => type == typeof(iStarDoor) ? "Door" : type.Name;
        static Type ServedType(Type type) => type == typeof(Door) ? typeof(iStarDoor) : type;

        static ServerResult NotConnected() => ServerResult.Failed("Not connected to the server", "COMMUNICATION_ERROR_OCCURED");

        DataTable Table(string name) => m_store.Tables[name] ?? m_store.Tables.Add(name);

        void Save() => m_store.WriteXml(m_path, XmlWriteMode.WriteSchema);

        DataRow[] Select(Type type, string where, object[] args, out DataTable table, out ServerResult fault)
        {
            table = null;
            fault = null;
            if (m_store == null)
                fault = NotConnected();
            else if (type == null || !type.IsSubclassOf(typeof(DataServiceObject)))
                fault = ServerResult.Failed("Unknown type: " + type, "UNKNOWN_TYPE");
            if (fault != null) return null;
            table = Table(TableName(type));
            try
            {
                return table.Select(Fill(where, args));
            }
            catch (Exception ex)
            {
                fault = ServerResult.Failed(ex.Message, "INVALID_CRITERIA");
                return null;
            }
        }

        static DataRow FindRow(DataTable table, object objectID)
        {
            if (!table.Columns.Contains("ObjectID") || objectID == null || objectID is DBNull) return null;
            return table.Select("ObjectID = " + Convert.ToInt32(objectID).ToString(CultureInfo.InvariantCulture)).FirstOrDefault();
        }

        static void SetValue(DataRow row, string name, object value)
        {
            if (value is Enum) value = Convert.ToInt32(value);
            bool isNull = value == null || value is DBNull;
            DataColumn c = row.Table.Columns[name];
            if (c == null)
            {
                if (isNull) return;
                c = row.Table.Columns.Add(name, value.GetType());
            }
            row[c] = isNull ? DBNull.Value : c.DataType.IsInstanceOfType(value) ? value : Convert.ChangeType(value, c.DataType, CultureInfo.InvariantCulture);
        }

        /// <summary>Puts each arg, as a literal, in place of the next ? outside quotes.</summary>
        static string Fill(string where, object[] args)
        {
            if (string.IsNullOrEmpty(where) || args == null) return where;
            var sb = new StringBuilder();
            bool quoted = false;
            int n = 0;
            foreach (char ch in where)
            {
                if (ch == '\'') quoted = !quoted;
                if (ch == '?' && !quoted && n < args.Length) sb.Append(Literal(args[n++]));
                else sb.Append(ch);
            }
            return sb.ToString();
        }

        static string Literal(object value)
        {
            if (value is DateTime d) return "#" + d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "#";
            if (value is bool b) return b ? "true" : "false";
            if (value is IFormattable f) return f.ToString(null, CultureInfo.InvariantCulture);
            return "'" + Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''") + "'";
        }
    }
}
