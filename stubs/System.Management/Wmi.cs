// Stand-in for the framework's System.Management (WMI), whose Mono build throws NotImplementedException. The
// suite reads Hyper-V hosts through it (\\host\root\virtualization, \\host\root\virtualization\v2, \\host\root\cimv2);
// a host is not rebuilt: the objects come from the lab file (Lab.cs), one XML element per WMI instance, and an
// instance is related (GetRelated, ASSOCIATORS OF) to the element it sits in and to the elements it holds.
// A host that is not in the lab answers as an unreachable host does. Only the members that the suite calls.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace System.Management
{
    public class ManagementException : SystemException
    {
        public ManagementException(string message) : base(message) { }
    }

    public enum ImpersonationLevel { Default, Anonymous, Identify, Impersonate, Delegate }

    public class ConnectionOptions
    {
        public string Username { get; set; }
        public string Password { get; set; }
        public ImpersonationLevel Impersonation { get; set; } = ImpersonationLevel.Impersonate;
        public bool EnablePrivileges { get; set; }
    }

    // \\server\namespace[:Class[.key="value",...]], a namespace (root\cimv2) or a class (Msvm_ComputerSystem.Name="x")
    public class ManagementPath
    {
        public ManagementPath(string path) { Path = path ?? ""; }
        public string Path { get; set; }

        internal string NamespacePart
        {
            get
            {
                var colon = Path.IndexOf(':');
                var quote = Path.IndexOfAny(new[] { '"', '=' });
                if (colon >= 0 && (quote < 0 || quote > colon)) return Path.Substring(0, colon);
                return Path.Contains(@"\") && quote < 0 ? Path : "";
            }
        }

        public string Server => NamespacePart.StartsWith(@"\\") ? NamespacePart.Substring(2).Split('\\')[0] : ".";
        public string NamespacePath => NamespacePart.StartsWith(@"\\") ? string.Join(@"\", NamespacePart.Substring(2).Split('\\').Skip(1)) : NamespacePart;
        public string RelativePath => Path.Substring(NamespacePart.Length).TrimStart(':');
        public string ClassName => RelativePath.Split('.')[0];
        public override string ToString() => Path;
    }

    public class ManagementScope
    {
        internal XElement Host, Namespace;

        public ManagementScope(string path) : this(new ManagementPath(path), null) { }
        public ManagementScope(ManagementPath path, ConnectionOptions options)
        {
            Path = path;
            Options = options ?? new ConnectionOptions();
        }

        public ManagementPath Path { get; set; }
        public ConnectionOptions Options { get; set; }
        public bool IsConnected => Namespace != null;

        public void Connect()
        {
            var host = Lab.Host(Path.Server);
            if (host == null) throw Lab.RpcUnavailable();
            if (!Lab.Accepts(host, Options.Username, Options.Password))
                throw new UnauthorizedAccessException("Access is denied. (Exception from HRESULT: 0x80070005 (E_ACCESSDENIED))");
            var ns = Path.NamespacePath.Length == 0 ? @"root\cimv2" : Path.NamespacePath;
            Namespace = host.Elements("namespace").FirstOrDefault(n => Lab.Same((string)n.Attribute("name"), ns))
                ?? throw new ManagementException("Invalid namespace ");
            Host = host;
        }

        internal IEnumerable<ManagementObject> Instances(string className)
        {
            if (!IsConnected) Connect();
            return Namespace.Descendants().Where(e => Lab.Same(e.Name.LocalName, className)).Select(e => new ManagementObject(e, this, null));
        }

        // The instance named by a path: its class and every key="value" it gives must match.
        internal ManagementObject Find(string path)
        {
            var relative = new ManagementPath(path).RelativePath;
            var keys = relative.Contains(".") ? relative.Substring(relative.IndexOf('.') + 1) : "";
            var pairs = Regex.Matches(keys, @"(\w+)\s*=\s*""((?:\\.|[^""\\])*)""").Cast<Match>().ToList();
            return Instances(relative.Split('.')[0]).FirstOrDefault(o => pairs.Count > 0 && pairs.All(p =>
                Lab.Same(p.Groups[1].Value, "CreationClassName") ? Lab.Same(p.Groups[2].Value, o.ClassName)
                : Lab.Same(Convert.ToString(o.Find(p.Groups[1].Value)), Regex.Replace(p.Groups[2].Value, @"\\(.)", "$1"))));
        }
    }

    public class ObjectQuery
    {
        public ObjectQuery(string query) { QueryString = query; }
        public string QueryString { get; set; }
    }

    public class ManagementObjectSearcher
    {
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query)
        {
            Scope = scope;
            Query = query;
        }

        public ManagementScope Scope { get; set; }
        public ObjectQuery Query { get; set; }

        public ManagementObjectCollection Get()
        {
            if (!Scope.IsConnected) Scope.Connect();
            return new ManagementObjectCollection(Wql.Run(Scope, Query.QueryString));
        }
    }

    public class ManagementClass
    {
        public ManagementClass(string path)
        {
            var parsed = new ManagementPath(path);
            ClassName = parsed.ClassName;
            Scope = new ManagementScope(new ManagementPath(parsed.NamespacePart), null);
        }

        public string ClassName { get; }
        public ManagementScope Scope { get; set; }
        public ManagementObjectCollection GetInstances() => new ManagementObjectCollection(Scope.Instances(ClassName).Cast<ManagementBaseObject>().ToList());
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        readonly List<ManagementBaseObject> items;
        internal ManagementObjectCollection(List<ManagementBaseObject> items) { this.items = items; }

        public int Count => items.Count;
        public ManagementObjectEnumerator GetEnumerator() => new ManagementObjectEnumerator(items);
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        /// <summary>
        /// Releases nothing in this stub; the real collection's Dispose frees the COM objects
        /// behind the enumerated instances.
        /// </summary>
        public void Dispose() { }

        public class ManagementObjectEnumerator : IEnumerator, IDisposable
        {
            readonly List<ManagementBaseObject> items;
            int at = -1;
            internal ManagementObjectEnumerator(List<ManagementBaseObject> items) { this.items = items; }

            public ManagementBaseObject Current => items[at];
            object IEnumerator.Current => Current;
            public bool MoveNext() => ++at < items.Count;
            public void Reset() => at = -1;
            public void Dispose() { }
        }
    }

    public class PropertyData
    {
        internal PropertyData(string name, object value) { Name = name; Value = value; }
        public string Name { get; }
        /// <summary>
        /// Setting Value here changes only this PropertyData, and the collection builds a fresh one
        /// on each lookup, so the object never sees the change. In System.Management, setting it
        /// writes the property on the owning object.
        /// </summary>
        public object Value { get; set; }
    }

    public class PropertyDataCollection : IEnumerable
    {
        readonly ManagementBaseObject owner;
        internal PropertyDataCollection(ManagementBaseObject owner) { this.owner = owner; }

        public int Count => owner.Names.Count();
        public PropertyData this[string propertyName] => new PropertyData(owner.Names.FirstOrDefault(n => Lab.Same(n, propertyName)) ?? throw new ManagementException("Not found "), owner[propertyName]);
        public IEnumerator GetEnumerator() => owner.Names.Select(n => new PropertyData(n, owner[n])).GetEnumerator();
    }

    public class ManagementBaseObject
    {
        internal readonly XElement Node;
        internal readonly ManagementScope Scope;
        readonly List<string> columns;

        internal ManagementBaseObject(XElement node, ManagementScope scope, List<string> columns)
        {
            Node = node;
            Scope = scope;
            this.columns = columns;
        }

        internal string ClassName => Node.Name.LocalName;

        // The lab's attributes, or the SELECT list's, in their order.
        internal IEnumerable<string> Names => Node.Attributes().Select(a => a.Name.LocalName).Where(n => columns == null || columns.Any(c => Lab.Same(c, n)));

        // First attribute among InstanceID, DeviceID, Name, else the first one, as WMI's key.
        internal string RelativePath
        {
            get
            {
                var key = new[] { "InstanceID", "DeviceID", "Name" }.Select(k => Node.Attribute(k)).FirstOrDefault(a => a != null) ?? Node.Attributes().FirstOrDefault();
                return key == null ? ClassName : ClassName + "." + key.Name.LocalName + "=\"" + key.Value.Replace(@"\", @"\\").Replace("\"", "\\\"") + "\"";
            }
        }

        internal string FullPath => @"\\" + Scope.Host.Attribute("name").Value + @"\" + Scope.Namespace.Attribute("name").Value + ":" + RelativePath;

        // The value, or null when the property is absent.
        internal object Find(string name)
        {
            switch (name.ToUpperInvariant())
            {
                case "__CLASS": return ClassName;
                case "__RELPATH": return RelativePath;
                case "__PATH": return FullPath;
                case "__SERVER": return Scope.Host.Attribute("name").Value;
                case "__NAMESPACE": return Scope.Namespace.Attribute("name").Value;
            }
            var name2 = Names.FirstOrDefault(n => Lab.Same(n, name));
            return name2 == null ? null : Lab.Value(ClassName, name2, Node.Attribute(name2).Value);
        }

        /// <summary>
        /// Read-only in this stub; the real indexer also has a setter that changes a property's
        /// value.
        /// </summary>
        public object this[string propertyName] => Find(propertyName) ?? throw new ManagementException("Not found ");
        public object GetPropertyValue(string propertyName) => this[propertyName];
        public PropertyDataCollection Properties => new PropertyDataCollection(this);

        internal IEnumerable<ManagementBaseObject> Related(string className) =>
            Node.Elements().Concat(Node.Parent != Scope.Namespace && Node.Parent != null ? new[] { Node.Parent } : new XElement[0])
                .Where(e => className == null || Lab.Same(e.Name.LocalName, className))
                .Select(e => new ManagementObject(e, Scope, null));
    }

    public class ManagementObject : ManagementBaseObject
    {
        internal ManagementObject(XElement node, ManagementScope scope, List<string> columns) : base(node, scope, columns) { }

        public ManagementPath Path => new ManagementPath(FullPath);
        /// <summary>
        /// Empty in this stub, so it never fails. The real Get binds to WMI, loads the instance's
        /// properties and throws when the instance is missing. Here, each property is read from its
        /// lab element when it is asked for.
        /// </summary>
        public void Get() { }
        public ManagementObjectCollection GetRelated(string relatedClass) => new ManagementObjectCollection(Related(relatedClass).ToList());
    }
}
