// Stand-in for System.Management's query classes (WMI) on Linux: ManagementScope, ManagementPath, ObjectQuery,
// SelectQuery, the option classes, ManagementObjectSearcher and ManagementObjectCollection. Queries are answered
// from the machine-description file named by IXVEVO_WMI (see Machine.cs).
using System.Collections;
using System.Collections.Generic;

namespace System.Management
{
    public class ManagementScope
    {
        public ManagementScope() : this("root\\cimv2") { }
        public ManagementScope(string path) { Path = new ManagementPath(path); }
        public ManagementPath Path { get; set; }
    }

    public class ManagementPath
    {
        public ManagementPath() { }
        public ManagementPath(string path) { Path = path; }
        public string Path { get; set; }
        public override string ToString() => Path;
    }

    public class ObjectGetOptions { }
    public class InvokeMethodOptions { }

    public class ObjectQuery
    {
        public ObjectQuery() { }
        public ObjectQuery(string query) { QueryString = query; }
        public virtual string QueryString { get; set; }
    }

    public class WqlObjectQuery : ObjectQuery
    {
        public WqlObjectQuery() { }
        public WqlObjectQuery(string query) : base(query) { }
    }

    public class SelectQuery : WqlObjectQuery
    {
        public SelectQuery(string queryOrClassName) : base(queryOrClassName.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase)
            ? queryOrClassName : "select * from " + queryOrClassName) { }
        public SelectQuery(string className, string condition)
            : base("select * from " + className + (string.IsNullOrEmpty(condition) ? "" : " where " + condition)) { }
    }

    public class ManagementException : SystemException
    {
        public ManagementException(string message) : base(message) { }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        public ManagementObjectSearcher() : this(new ManagementScope(), new ObjectQuery()) { }
        public ManagementObjectSearcher(string queryString) : this(new ManagementScope(), new ObjectQuery(queryString)) { }
        public ManagementObjectSearcher(ObjectQuery query) : this(new ManagementScope(), query) { }
        public ManagementObjectSearcher(string scope, string queryString) : this(new ManagementScope(scope), new ObjectQuery(queryString)) { }
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query) { Scope = scope; Query = query; }

        public ManagementScope Scope { get; set; }
        public ObjectQuery Query { get; set; }

        public ManagementObjectCollection Get() =>
            new ManagementObjectCollection(Machine.Query(Scope.Path.Path, Query.QueryString));

        public void Dispose() { }
    }

    public class ManagementObjectCollection : ICollection, IDisposable
    {
        readonly List<ManagementObject> items;
        internal ManagementObjectCollection(List<ManagementObject> items) { this.items = items; }
        public int Count => items.Count;
        public bool IsSynchronized => false;
        public object SyncRoot => this;
        public void CopyTo(Array array, int index) => ((ICollection)items).CopyTo(array, index);
        public IEnumerator GetEnumerator() => items.GetEnumerator();
        public void Dispose() { }
    }
}
