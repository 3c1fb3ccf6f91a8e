// Stands in for the access-control server's client SDK (a plain in-process stand-in): data service layer.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Globalization;

namespace SoftwareHouse.CrossFire.Common.DataServiceLayer
{
    /// <summary>An object's values by column name, as the server sends it with a notification.</summary>
    [Serializable]
    public class CoreDSO
    {
        readonly Dictionary<string, object> m_values;

        internal CoreDSO(string typeFullName, IDictionary<string, object> values)
        {
            TypeFullName = typeFullName;
            m_values = new Dictionary<string, object>(values, StringComparer.OrdinalIgnoreCase);
        }

        internal CoreDSO(string typeFullName, DataRow row) : this(typeFullName, DataServiceObject.RowValues(row)) { }

        public string TypeFullName { get; }
        public object this[string key] => m_values.TryGetValue(key, out object v) ? v : null;
        public IEnumerable<string> Keys => m_values.Keys;
        public bool ContainsKey(string key) => m_values.ContainsKey(key);
    }

    /// <summary>Identifies one object on the server: its type and ObjectID.</summary>
    public class ObjectKey
    {
        internal ObjectKey(Type type, int objectID)
        {
            Type = type;
            ObjectID = objectID;
        }

        internal Type Type { get; }
        internal int ObjectID { get; }
        public override string ToString() => Type.Name + ":" + ObjectID;
    }

    /// <summary>A typed server object; its values are the columns of its row.</summary>
    public class DataServiceObject
    {
        internal readonly Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object Property(string name) => Values.TryGetValue(name, out object v) ? v : null;
        public void SetProperty(string name, object value) => Values[name] = value;
        public ObjectKey ObjectKey => new ObjectKey(GetType(), Get<int>("ObjectID"));

        protected T Get<T>(string name)
        {
            object v = Property(name);
            if (v == null || v is DBNull) return default(T);
            return v is T t ? t : (T)Convert.ChangeType(v, typeof(T), CultureInfo.InvariantCulture);
        }

        internal CoreDSO ToDSO() => new CoreDSO(GetType().FullName, Values);

        internal static DataServiceObject Create(Type type, DataRow row)
        {
            var o = (DataServiceObject)Activator.CreateInstance(type);
            foreach (var kv in RowValues(row)) o.Values[kv.Key] = kv.Value;
            return o;
        }

        internal static Dictionary<string, object> RowValues(DataRow row)
        {
            var d = new Dictionary<string, object>();
            foreach (DataColumn c in row.Table.Columns) d[c.ColumnName] = row[c];
            return d;
        }
    }

    public interface IDataServiceCollection : IEnumerable
    {
        DataTable DataTable { get; }
        int Count { get; }
        bool CompleteCollection { get; }
        int TotalRowsInAllPages { get; }
    }

    /// <summary>One page of a type's rows; enumerating it gives the typed objects.</summary>
    public class DataServiceCollection : IDataServiceCollection
    {
        readonly Type m_type;

        internal DataServiceCollection(Type type, DataTable table, int totalRows)
        {
            m_type = type;
            DataTable = table;
            TotalRowsInAllPages = totalRows;
        }

        public DataTable DataTable { get; }
        public int Count => DataTable.Rows.Count;
        public bool CompleteCollection => Count == TotalRowsInAllPages;
        public int TotalRowsInAllPages { get; }

        public IEnumerator GetEnumerator()
        {
            foreach (DataRow r in DataTable.Rows) yield return DataServiceObject.Create(m_type, r);
        }
    }

    public class ObservableDSOCollection : ObservableCollection<CoreDSO> { }

    public class FieldDescriptor { }

    public class DataTypeService
    {
        public static DataTypeService Instance { get; } = new DataTypeService();

        // The in-process server knows its types already; there is nothing to register.
        public void RegisterTypeDescriptors() { }
    }

    [Serializable]
    public class ObjectChangedEventArgs : EventArgs { }

    [Serializable]
    public class ObjectCreatedEventArgs : EventArgs { }

    [Serializable]
    public class ObjectDeletedEventArgs : EventArgs { }
}
