// Stand-in for PowerShell's System.Management.Automation, which Mono does not have. A Hyper-V host and its
// remoting are not rebuilt: the commands that the suite sends, Get-Counter (-ComputerName, -Counter) and
// New-PSSession (-ComputerName, -Credential), are answered from the Hyper-V lab file (see
// stubs/System.Management/Lab.cs): a host's <counter path="\Object(Instance)\Counter" value="n"/> entries give the
// samples, with * and ? matching as in counter paths. A host that is not in the lab answers as an unreachable one;
// errors that PowerShell writes without stopping go to Streams.Error. Only the members that the suite calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Security;
using System.Text.RegularExpressions;
using Microsoft.PowerShell.Commands.GetCounter;
using System.Management.Automation.Remoting;
using System.Management.Automation.Runspaces;

namespace System.Management.Automation
{
    public class RuntimeException : SystemException
    {
        public RuntimeException(string message) : base(message) { }
    }

    public class ErrorRecord
    {
        internal ErrorRecord(Exception exception) { Exception = exception; }
        public Exception Exception { get; }
        public override string ToString() => Exception.Message;
    }

    public class PSDataCollection<T> : Collection<T> { }

    public class PSDataStreams
    {
        public PSDataCollection<ErrorRecord> Error { get; } = new PSDataCollection<ErrorRecord>();
    }

    public sealed class PSCredential
    {
        public PSCredential(string userName, SecureString password)
        {
            if (string.IsNullOrEmpty(userName))
                throw new ArgumentException("Cannot process argument because the value of argument \"userName\" is not valid. Change the value of the \"userName\" argument and run the operation again.");
            UserName = userName;
            Password = password;
        }

        public string UserName { get; }
        public SecureString Password { get; }
        internal string PlainPassword => new NetworkCredential("", Password).Password;
    }

    public class PSPropertyInfo
    {
        internal PSPropertyInfo(string name, object value) { Name = name; Value = value; }
        public string Name { get; }
        /// <summary>
        /// Setting Value changes only this copy and not the wrapped object. In PowerShell, setting
        /// it sets the object's property.
        /// </summary>
        public object Value { get; set; }
    }

    public class PSMemberInfoCollection<T> : IEnumerable<T> where T : PSPropertyInfo
    {
        readonly List<T> members;
        internal PSMemberInfoCollection(IEnumerable<T> members) { this.members = members.ToList(); }
        public T this[string name] => members.FirstOrDefault(m => string.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase));
        public IEnumerator<T> GetEnumerator() => members.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    // Wraps a command's output; its properties are the object's public properties, named ignoring case.
    public class PSObject
    {
        public PSObject(object obj) { BaseObject = obj; }
        public object BaseObject { get; }
        /// <summary>
        /// The collection holds only the wrapped object's public, non-indexed properties, read anew
        /// on each call. PowerShell's collection also holds adapted and extended members.
        /// </summary>
        public PSMemberInfoCollection<PSPropertyInfo> Properties => new PSMemberInfoCollection<PSPropertyInfo>(
            BaseObject.GetType().GetProperties().Where(p => p.GetIndexParameters().Length == 0).Select(p => new PSPropertyInfo(p.Name, p.GetValue(BaseObject))));
        public override string ToString() => BaseObject.ToString();
    }

    public sealed class PSCommand
    {
        internal readonly List<KeyValuePair<string, Dictionary<string, object>>> Commands = new List<KeyValuePair<string, Dictionary<string, object>>>();

        public PSCommand AddCommand(string command)
        {
            Commands.Add(new KeyValuePair<string, Dictionary<string, object>>(command, new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)));
            return this;
        }

        public PSCommand AddParameter(string parameterName, object value)
        {
            Commands.Last().Value[parameterName] = value;
            return this;
        }
    }

    public sealed class PowerShell : IDisposable
    {
        PowerShell() { }
        public static PowerShell Create() => new PowerShell();

        public PSCommand Commands { get; set; } = new PSCommand();
        /// <summary>
        /// The runspace is stored but never used, and Open, Close and Dispose do nothing. Commands
        /// therefore run the same with no runspace or one that is not opened, where PowerShell
        /// throws for a runspace that is not open.
        /// </summary>
        public Runspace Runspace { get; set; }
        public PSDataStreams Streams { get; } = new PSDataStreams();

        // Runs the commands in turn; the output is the last one's.
        public Collection<PSObject> Invoke()
        {
            var output = new Collection<PSObject>();
            foreach (var command in Commands.Commands)
            {
                output.Clear();
                foreach (var result in Run(command.Key, command.Value)) output.Add(new PSObject(result));
            }
            return output;
        }

        /// <summary>
        /// Output that is not already a T is dropped. PowerShell instead converts it to T and
        /// throws when it cannot.
        /// </summary>
        public Collection<T> Invoke<T>() => new Collection<T>(Invoke().Select(o => o.BaseObject).OfType<T>().ToList());

        public void Dispose() { }

        IEnumerable<object> Run(string command, Dictionary<string, object> parameters)
        {
            string[] known;
            switch (command.ToLowerInvariant())
            {
                case "get-counter": known = new[] { "ComputerName", "Counter" }; break;
                case "new-pssession": known = new[] { "ComputerName", "Credential" }; break;
                default:
                    // PowerShell throws CommandNotFoundException, a subclass of RuntimeException;
                    // this stub throws a plain RuntimeException.
                    throw new RuntimeException("The term '" + command + "' is not recognized as the name of a cmdlet, function, script file, or operable program. Check the spelling of the name, or if a path was included, verify that the path is correct and try again.");
            }
            var unknown = parameters.Keys.FirstOrDefault(k => !known.Contains(k, StringComparer.OrdinalIgnoreCase));
            // PowerShell throws ParameterBindingException for an unknown parameter; this stub
            // throws a plain RuntimeException.
            if (unknown != null) throw new RuntimeException("A parameter cannot be found that matches parameter name '" + unknown + "'.");
            parameters.TryGetValue("ComputerName", out var computers);
            var names = Strings(computers).DefaultIfEmpty(Environment.MachineName).ToList();
            if (command.Equals("get-counter", StringComparison.OrdinalIgnoreCase))
            {
                parameters.TryGetValue("Counter", out var counters);
                return GetCounter(names, Strings(counters).ToList());
            }
            parameters.TryGetValue("Credential", out var credential);
            return NewPSSession(names, credential as PSCredential);
        }

        static IEnumerable<string> Strings(object value) =>
            value == null ? new string[0] : value is string text ? new[] { text } : value is IEnumerable list ? list.Cast<object>().Select(Convert.ToString) : new[] { Convert.ToString(value) };

        void Error(string message, Exception exception = null) => Streams.Error.Add(new ErrorRecord(exception ?? new Exception(message)));

        IEnumerable<object> NewPSSession(List<string> computers, PSCredential credential)
        {
            var sessions = new List<object>();
            foreach (var computer in computers)
            {
                var host = Lab.Host(computer);
                var failure = host == null
                    ? "WinRM cannot process the request. The following error occurred while using Kerberos authentication: Cannot find the computer " + computer + ". Verify that the computer exists on the network and that the name provided is spelled correctly."
                    : credential != null && !Lab.Accepts(host, credential.UserName, credential.PlainPassword) ? "Access is denied." : null;
                if (failure == null) sessions.Add(new PSSession(computer));
                else Error(null, new PSRemotingTransportException("Connecting to remote server " + computer + " failed with the following error message : " + failure + " For more information, see the about_Remote_Troubleshooting Help topic."));
            }
            return sessions;
        }

        // \\computer\Object(Instance)\Counter, the computer and the instance optional.
        static readonly Regex CounterPath = new Regex(@"^(?:\\\\([^\\]+))?\\([^\\(]+)(?:\((.*)\))?\\([^\\]+)$");

        static Regex Wildcard(string pattern) => new Regex("^" + Regex.Escape(pattern).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase);

        IEnumerable<object> GetCounter(List<string> computers, List<string> paths)
        {
            var timestamp = DateTime.Now;
            var samples = new List<PerformanceCounterSample>();
            foreach (var computer in computers)
                foreach (var path in paths)
                {
                    var wanted = CounterPath.Match(path.Trim());
                    if (!wanted.Success) { Error("Unable to parse the counter path. Check the format and syntax of the specified path."); continue; }
                    var name = wanted.Groups[1].Success ? wanted.Groups[1].Value : computer;
                    var host = Lab.Host(name);
                    if (host == null) { Error("Unable to connect to the specified computer or the computer is offline."); continue; }
                    var counters = host.Elements("counter").Select(c => new { Parts = CounterPath.Match((string)c.Attribute("path")), Value = (string)c.Attribute("value") })
                        .Where(c => Wildcard(wanted.Groups[2].Value).IsMatch(c.Parts.Groups[2].Value)).ToList();
                    if (counters.Count == 0) { Error("The specified object was not found on the computer."); continue; }
                    counters = counters.Where(c => Wildcard(wanted.Groups[4].Value).IsMatch(c.Parts.Groups[4].Value)).ToList();
                    if (counters.Count == 0) { Error("The specified counter could not be found."); continue; }
                    counters = counters.Where(c => wanted.Groups[3].Success ? c.Parts.Groups[3].Success && Wildcard(wanted.Groups[3].Value).IsMatch(c.Parts.Groups[3].Value) : !c.Parts.Groups[3].Success).ToList();
                    if (counters.Count == 0) { Error("The specified instance is not present."); continue; }
                    foreach (var c in counters)
                    {
                        var instance = c.Parts.Groups[3].Success ? c.Parts.Groups[3].Value.ToLowerInvariant() : "";
                        samples.Add(new PerformanceCounterSample
                        {
                            Path = (@"\\" + name + @"\" + c.Parts.Groups[2].Value + (instance.Length > 0 ? "(" + instance + ")" : "") + @"\" + c.Parts.Groups[4].Value).ToLowerInvariant(),
                            InstanceName = instance,
                            CookedValue = double.Parse(c.Value, CultureInfo.InvariantCulture),
                            Timestamp = timestamp
                        });
                    }
                }
            return samples.Count == 0 ? new object[0] : new object[] { new PerformanceCounterSampleSet { Timestamp = timestamp, CounterSamples = samples.ToArray() } };
        }
    }
}

namespace System.Management.Automation.Remoting
{
    public class PSRemotingTransportException : RuntimeException
    {
        public PSRemotingTransportException(string message) : base(message) { }
    }
}

namespace System.Management.Automation.Runspaces
{
    public static class RunspaceFactory
    {
        public static Runspace CreateRunspace() => new Runspace();
    }

    public sealed class Runspace : IDisposable
    {
        internal Runspace() { }
        public void Open() { }
        public void Close() { }
        public void Dispose() { }
    }

    public class PSSession
    {
        internal PSSession(string computerName) { ComputerName = computerName; }
        public string ComputerName { get; }
    }
}

// Get-Counter's output types (Microsoft.PowerShell.Commands.Diagnostics on Windows).
namespace Microsoft.PowerShell.Commands.GetCounter
{
    public class PerformanceCounterSampleSet
    {
        public DateTime Timestamp { get; set; }
        public PerformanceCounterSample[] CounterSamples { get; set; }
    }

    public class PerformanceCounterSample
    {
        public string Path { get; set; }
        public string InstanceName { get; set; }
        public double CookedValue { get; set; }
        public DateTime Timestamp { get; set; }
    }
}
