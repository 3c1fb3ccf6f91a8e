// Stands in for the access-control server's client SDK (a plain in-process stand-in): core types.
using System;
using System.Collections.Generic;

namespace SoftwareHouse.CrossFire.Common.Core
{
    public class ServerFault
    {
        public string Message { get; internal set; }
        public int FaultCode { get; internal set; }
        public string ResourceId { get; internal set; }
        public List<string> ResourceFullNameForArgs { get; } = new List<string>();
    }

    /// <summary>The outcome of a server call; Fault is Nothing on success.</summary>
    public class ServerResult
    {
        public Exception Exception { get; internal set; }
        public ServerFault Fault { get; internal set; }
        public object OperationResult { get; }

        internal static ServerResult Failed(string message, string resourceId) =>
            new ServerResult { Fault = new ServerFault { Message = message, FaultCode = 1, ResourceId = resourceId } };
    }

    public enum CollectionOptions { WITH_HINT }

    /// <summary>A query: type, where text with ? for each arg, the columns to return, and the page.</summary>
    public class CollectionCriteria
    {
        public CollectionCriteria(Type type, string where, object[] args, string[] columns = null)
        {
            Type = type;
            Where = where;
            Args = args;
            Columns = columns;
        }

        public CollectionCriteria(Type type, string where, object[] args, string[] columns, CollectionOptions options)
            : this(type, where, args, columns) { }

        internal Type Type { get; }
        internal string Where { get; }
        internal object[] Args { get; }
        internal string[] Columns { get; }
        public int PageSize { get; set; }
        public int PageNumber { get; set; }
    }

    public static class CoreEnvironment
    {
        public static string MachineName => Environment.MachineName;
    }
}
