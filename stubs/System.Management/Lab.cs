// Part of the stand-in for System.Management (WMI on Hyper-V hosts): reads the lab file that describes the hosts
// (stubs/HyperVLab.xml, or the file named by the HYPERV_LAB_FILE environment variable) and evaluates the WQL
// that the suite sends over the lab's objects. The PowerShell stand-in reads its counter values from here too.
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Xml.Linq;

[assembly: InternalsVisibleTo("System.Management.Automation")]

namespace System.Management
{
    internal static class Lab
    {
        internal const string Setting = "HYPERV_LAB_FILE";
        static readonly object gate = new object();
        static string loadedPath;
        static DateTime loadedTime;
        static XElement root;

        internal static XElement Root
        {
            get
            {
                lock (gate)
                {
                    var path = FilePath();
                    var time = File.GetLastWriteTimeUtc(path);
                    if (root == null || path != loadedPath || time != loadedTime)
                    {
                        root = XElement.Load(path);
                        loadedPath = path;
                        loadedTime = time;
                    }
                    return root;
                }
            }
        }

        // The setting, else HyperVLab.xml beside this assembly, or in a folder above it or its stubs/ folder.
        static string FilePath()
        {
            var path = Environment.GetEnvironmentVariable(Setting);
            if (!string.IsNullOrEmpty(path)) return path;
            for (var dir = Path.GetDirectoryName(typeof(Lab).Assembly.Location); !string.IsNullOrEmpty(dir); dir = Path.GetDirectoryName(dir))
                foreach (var file in new[] { Path.Combine(dir, "HyperVLab.xml"), Path.Combine(dir, "stubs", "HyperVLab.xml") })
                    if (File.Exists(file)) return file;
            throw new FileNotFoundException("The Hyper-V lab file was not found; set " + Setting + ".", "HyperVLab.xml");
        }

        // A host by its name or its first label (FQDN); "", "." and "localhost" are this machine. Null when absent.
        internal static XElement Host(string name)
        {
            if (string.IsNullOrEmpty(name) || name == "." || name.Equals("localhost", StringComparison.OrdinalIgnoreCase)) name = Environment.MachineName;
            return Root.Elements("host").FirstOrDefault(h => Same((string)h.Attribute("name"), name) || Same((string)h.Attribute("name"), name.Split('.')[0]));
        }

        // Credentials are checked only when given and when the host names a user; DOMAIN\user and user@domain name the user.
        internal static bool Accepts(XElement host, string user, string password)
        {
            var hostUser = (string)host.Attribute("user");
            if (string.IsNullOrEmpty(user) || hostUser == null) return true;
            return Same(Account(user), Account(hostUser)) && (password ?? "") == ((string)host.Attribute("password") ?? "");
        }

        static string Account(string user) => user.Substring(user.LastIndexOf('\\') + 1).Split('@')[0];

        internal static bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        internal static COMException RpcUnavailable() => new COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", unchecked((int)0x800706BA));

        // A property's value, typed by the lab's <schema>: <class name="X|*" uint16="A B" boolean="C" array="D" .../>.
        internal static object Value(string className, string property, string text)
        {
            foreach (var cls in Root.Elements("schema").Elements("class").Where(c => Same((string)c.Attribute("name"), className) || (string)c.Attribute("name") == "*"))
                foreach (var type in cls.Attributes().Where(a => a.Name != "name" && a.Value.Split(' ').Any(p => Same(p, property))))
                    switch (type.Name.LocalName)
                    {
                        case "uint8": return byte.Parse(text, CultureInfo.InvariantCulture);
                        case "uint16": return ushort.Parse(text, CultureInfo.InvariantCulture);
                        case "uint32": return uint.Parse(text, CultureInfo.InvariantCulture);
                        case "uint64": return ulong.Parse(text, CultureInfo.InvariantCulture);
                        case "sint32": return int.Parse(text, CultureInfo.InvariantCulture);
                        case "boolean": return bool.Parse(text);
                        case "array": return text.Split('|');
                    }
            return text;
        }
    }

    // WQL: SELECT * | a, b FROM Class [WHERE condition] and ASSOCIATORS OF {path} [WHERE ResultClass = Class].
    // Conditions: = <> != < > <= >= LIKE, IS [NOT] NULL, AND, OR, NOT, parentheses; strings compare ignoring case.
    internal sealed class Wql
    {
        static readonly Regex Token = new Regex(@"\G\s*('(?:\\.|[^'\\])*'|""(?:\\.|[^""\\])*""|\{[^}]*\}|<>|!=|<=|>=|[=<>(),*]|[^\s=<>!(),{}'""*]+)");
        readonly List<string> tokens = new List<string>();
        int at;

        Wql(string text)
        {
            var end = 0;
            for (var m = Token.Match(text); m.Success; m = m.NextMatch()) { tokens.Add(m.Groups[1].Value); end = m.Index + m.Length; }
            if (text.Substring(end).Trim().Length > 0) throw Invalid();
        }

        static ManagementException Invalid() => new ManagementException("Invalid query ");

        string Peek => at < tokens.Count ? tokens[at] : "";
        string Next() => at < tokens.Count ? tokens[at++] : throw Invalid();
        bool Take(string word) { if (!Lab.Same(Peek, word)) return false; at++; return true; }
        void Expect(string word) { if (!Take(word)) throw Invalid(); }

        internal static List<ManagementBaseObject> Run(ManagementScope scope, string text)
        {
            var q = new Wql(text ?? "");
            List<ManagementBaseObject> result;
            if (q.Take("SELECT"))
            {
                List<string> columns = null;
                if (!q.Take("*"))
                    for (columns = new List<string> { q.Next() }; q.Take(",");) columns.Add(q.Next());
                q.Expect("FROM");
                var cls = q.Next();
                var where = q.Take("WHERE") ? q.Or() : (o => true);
                result = scope.Instances(cls).Where(where).Select(o => (ManagementBaseObject)new ManagementObject(o.Node, o.Scope, columns)).ToList();
            }
            else if (q.Take("ASSOCIATORS"))
            {
                q.Expect("OF");
                var path = q.Next();
                if (!path.StartsWith("{")) throw Invalid();
                string resultClass = null;
                // Only a ResultClass condition is read after WHERE in this stub, and any other
                // keyword there is rejected as an invalid query. Real WQL also accepts AssocClass,
                // Role, ResultRole, ClassDefsOnly and other keywords in an ASSOCIATORS OF query.
                if (q.Take("WHERE")) { q.Expect("ResultClass"); q.Expect("="); resultClass = q.Next(); }
                var source = scope.Find(path.Trim('{', '}'));
                result = source == null ? new List<ManagementBaseObject>() : source.Related(resultClass).ToList();
            }
            else throw Invalid();
            if (q.at != q.tokens.Count) throw Invalid();
            return result;
        }

        Func<ManagementBaseObject, bool> Or()
        {
            var left = And();
            while (Take("OR")) { var a = left; var b = And(); left = o => a(o) || b(o); }
            return left;
        }

        Func<ManagementBaseObject, bool> And()
        {
            var left = Not();
            while (Take("AND")) { var a = left; var b = Not(); left = o => a(o) && b(o); }
            return left;
        }

        Func<ManagementBaseObject, bool> Not()
        {
            if (Take("NOT")) { var inner = Not(); return o => !inner(o); }
            if (Take("(")) { var inner = Or(); Expect(")"); return inner; }
            var property = Next();
            if (Take("IS"))
            {
                var not = Take("NOT");
                Expect("NULL");
                return o => (o.Find(property) == null) != not;
            }
            var op = Next().ToUpperInvariant();
            var literal = Next();
            var isText = literal.StartsWith("'") || literal.StartsWith("\"");
            if (isText) literal = Regex.Replace(literal.Substring(1, literal.Length - 2), @"\\(.)", "$1");
            if (op == "LIKE")
            {
                // Only % and _ act as wildcards in this stub, and Regex.Escape turns a [ ] pair
                // into literal brackets. In real WQL, [ ] in a LIKE pattern matches one character
                // from a set or range.
                var like = new Regex("^" + Regex.Replace(Regex.Escape(literal), @"%|_", m => m.Value == "%" ? ".*" : ".") + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                return o => o.Find(property) is object v && like.IsMatch(Convert.ToString(v, CultureInfo.InvariantCulture));
            }
            Func<int, bool> test;
            switch (op)
            {
                case "=": test = c => c == 0; break;
                case "<>": case "!=": test = c => c != 0; break;
                case "<": test = c => c < 0; break;
                case ">": test = c => c > 0; break;
                case "<=": test = c => c <= 0; break;
                case ">=": test = c => c >= 0; break;
                default: throw Invalid();
            }
            return o => o.Find(property) is object v && test(Compare(v, literal));
        }

        static int Compare(object value, string literal)
        {
            var text = Convert.ToString(value, CultureInfo.InvariantCulture);
            if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var a) && double.TryParse(literal, NumberStyles.Float, CultureInfo.InvariantCulture, out var b))
                return a.CompareTo(b);
            return string.Compare(text, literal, StringComparison.OrdinalIgnoreCase);
        }
    }
}
