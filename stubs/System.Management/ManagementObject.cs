// Stand-in for System.Management's ManagementBaseObject, ManagementObject, PropertyDataCollection and PropertyData
// (WMI) on Linux. Property values and method results come from the machine-description file named by IXVEVO_WMI
// (see Machine.cs); InvokeMethod returns the <out> values that the file gives the object's <method>.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace System.Management
{
    public class ManagementBaseObject : IDisposable
    {
        Dictionary<string, object> properties;
        readonly bool projected;

        internal ManagementBaseObject(Dictionary<string, object> properties, bool projected = false)
        {
            this.properties = properties;
            this.projected = projected;
        }

        internal virtual Dictionary<string, object> Values => properties;

        public object this[string propertyName] => GetPropertyValue(propertyName);

        public object GetPropertyValue(string propertyName)
        {
            if (Values.TryGetValue(propertyName, out var value)) return value;
            if (projected) throw new ManagementException("Not found");
            return null;
        }

        public PropertyDataCollection Properties => new PropertyDataCollection(this);

        public void Dispose() { }
    }

    public class ManagementObject : ManagementBaseObject
    {
        XElement element;
        readonly ManagementScope scope;
        readonly ManagementPath path;
        Dictionary<string, object> bound;

        internal ManagementObject(XElement element, Dictionary<string, object> values, bool projected)
            : base(values, projected) { this.element = element; }

        public ManagementObject(string path) : this(new ManagementScope(), new ManagementPath(path), null) { }

        public ManagementObject(ManagementScope scope, ManagementPath path, ObjectGetOptions options) : base(null)
        {
            this.scope = scope ?? new ManagementScope();
            this.path = path;
        }

        // An object made from a path binds to the machine description on first use, as WMI does.
        internal override Dictionary<string, object> Values => base.Values ?? (bound = bound ?? Machine.Properties(Element));

        XElement Element => element = element ?? Machine.Resolve(scope.Path.Path, path.Path);

        XElement Method(string methodName) =>
            Element.Elements("method").FirstOrDefault(m => string.Equals((string)m.Attribute("name"), methodName, StringComparison.OrdinalIgnoreCase))
            ?? throw new ManagementException("Method not found: " + methodName);

        public object InvokeMethod(string methodName, object[] args)
        {
            var outs = Method(methodName).Elements("out").ToList();
            int i = 0;
            foreach (var o in outs.Where(o => !string.Equals((string)o.Attribute("name"), "ReturnValue", StringComparison.OrdinalIgnoreCase)))
            {
                if (args != null && i < args.Length) args[i] = Machine.Value(o);
                i++;
            }
            var ret = outs.FirstOrDefault(o => string.Equals((string)o.Attribute("name"), "ReturnValue", StringComparison.OrdinalIgnoreCase));
            return ret == null ? (object)0u : Machine.Value(ret);
        }

        public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options) =>
            new ManagementBaseObject(Method(methodName).Elements("out")
                .ToDictionary(o => (string)o.Attribute("name"), Machine.Value, StringComparer.OrdinalIgnoreCase));
    }

    public class PropertyDataCollection : ICollection
    {
        readonly ManagementBaseObject owner;
        internal PropertyDataCollection(ManagementBaseObject owner) { this.owner = owner; }

        public PropertyData this[string propertyName]
        {
            get { return new PropertyData(propertyName, owner.GetPropertyValue(propertyName)); }
        }

        public int Count => owner.Values.Count;
        public bool IsSynchronized => false;
        public object SyncRoot => this;
        public void CopyTo(Array array, int index) => owner.Values.Select(p => new PropertyData(p.Key, p.Value)).ToArray().CopyTo(array, index);
        public IEnumerator GetEnumerator() => owner.Values.Select(p => new PropertyData(p.Key, p.Value)).GetEnumerator();
    }

    public class PropertyData
    {
        internal PropertyData(string name, object value) { Name = name; Value = value; }
        public string Name { get; }
        public object Value { get; set; }
    }
}
