using System;
using System.Collections.Generic;
using System.Dynamic;
using System.IO;
using System.Management;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Hyper_V_Suite_Common
{
	// The other half of mGlob: logging, the ADO open/close helpers and the members that the
	// calling parts use beside those in MGlob.cs.
	public sealed partial class mGlob
	{
		public enum DBMS
		{
			MSAccess = 0
		}

		public static string gstrAppPath;
		public static bool IS_RESOURCE_DOMAIN;
		public static bool IS_RESOURCE_HOST;
		public static bool IS_RESOURCE_VM;

		// The data folder itself, ending in a backslash.
		public static string CurrentPath()
		{
			string fileName = "";
			return CurrentPath(ref fileName, true);
		}

		// Appends to the suite's log file in the data folder.
		public static void WriteToLog(int errNo, string msg, string module, string func)
		{
			string fileName = "Pelvera Virtualization Management Suite.Log";
			WriteToLogFile(CurrentPath(ref fileName, true), errNo, msg, module, func);
		}

		// A new file gets the header first. One record is
		// "MM-dd-yyyy HH:mm:ss   Module-Function<TAB>host<TAB>number<TAB>message".
		// Logging failures are swallowed, so writing to the log never raises an error in the caller.
		public static void WriteToLogFile(string path, int errNo, string msg, string module, string func, string host = "")
		{
			if (ISEmpty(path))
			{
				return;
			}
			try
			{
				bool writeHeader = !File.Exists(path);
				using (var writer = new StreamWriter(path, true))
				{
					if (writeHeader)
					{
						var headerWriter = writer;
						InitTaskLog(path, ref headerWriter);
						writer.WriteLine();
					}
					writer.WriteLine(DateTime.Now.ToString("MM-dd-yyyy HH:mm:ss") + Strings.Space(3) + module + "-" + func + "\t" + host + "\t" + errNo + "\t" + msg);
				}
			}
			catch (Exception)
			{
			}
		}

		// Opens an Access database through Jet. A failure is logged and retried once.
		public static bool OpenConnection(ref object cn, string mdbPath)
		{
			for (int attempt = 0; attempt < 2; attempt++)
			{
				try
				{
					if (cn == null)
					{
						cn = Interaction.CreateObject("ADODB.Connection", "");
					}
					NewLateBinding.LateSet(cn, null, "Provider", new object[] { "Microsoft.Jet.OLEDB.4.0" }, null, null);
					NewLateBinding.LateCall(cn, null, "Open", new object[] { mdbPath }, null, null, null, true);
					return true;
				}
				catch (Exception exc)
				{
					ProjectData.SetProjectError(exc);
					WriteToLog(Information.Err().Number, Information.Err().Description, "mGlob", "OpenConnection");
					ProjectData.ClearProjectError();
				}
			}
			return false;
		}

		// State 1 is the ADO open state.
		private static void CloseAdoObject(ref object obj, bool setNothing, string func)
		{
			try
			{
				if (obj != null && Conversions.ToInteger(NewLateBinding.LateGet(obj, null, "State", new object[0], null, null, null)) == 1)
				{
					NewLateBinding.LateCall(obj, null, "Close", new object[0], null, null, null, true);
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, func);
				ProjectData.ClearProjectError();
			}
			if (setNothing)
			{
				obj = null;
			}
		}

		public static void CloseConnection(ref object cn)
		{
			CloseAdoObject(ref cn, true, "CloseConnection");
		}

		public static void CloseRecordset(ref object rs, [System.Runtime.InteropServices.Optional][System.Runtime.InteropServices.DefaultParameterValue(true)] ref bool setNothing)
		{
			CloseAdoObject(ref rs, setNothing, "CloseRecordset");
		}

		// The Ex family acts only on the SQL Server back end.
		public static void CloseRecordsetEx(ref object rs)
		{
			if (ADConnectionManager.BackEndDatabase == 1)
			{
				CloseAdoObject(ref rs, true, "CloseRecordsetEx");
			}
		}

		public static void CloseDBConnectionEx(ref object cn)
		{
			if (ADConnectionManager.BackEndDatabase == 1)
			{
				CloseAdoObject(ref cn, true, "CloseDBConnectionEx");
			}
		}

		public static bool LookupEvaluationDomainList(string domain, ref object list)
		{
			if (list is Array)
			{
				foreach (object item in (Array)list)
				{
					if (string.Equals(Conversions.ToString(item), domain, StringComparison.OrdinalIgnoreCase))
					{
						return true;
					}
				}
			}
			return false;
		}

		// Connects to \\host\ns. On success wmiServices answers ExecQuery(wql); on failure errInfo
		// holds the error number [0] and its text [1].
		public static bool WMIOpenObjectEx(string host, string ns, string user, string pwd, ref object wmiServices, ref object errInfo)
		{
			try
			{
				var options = new ConnectionOptions();
				if (!ISEmpty(user) && !string.Equals(host, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
				{
					options.Username = user;
					options.Password = pwd;
				}
				var scope = new ManagementScope(new ManagementPath("\\\\" + host + "\\" + ns), options);
				scope.Connect();
				wmiServices = new WmiServices(scope);
				return true;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				errInfo = new object[] { Information.Err().Number, Information.Err().Description };
				ProjectData.ClearProjectError();
				wmiServices = null;
				return false;
			}
		}

		public sealed class WmiServices
		{
			private readonly ManagementScope scope;

			public WmiServices(ManagementScope scope)
			{
				this.scope = scope;
			}

			public List<WmiObject> ExecQuery(string wql)
			{
				var result = new List<WmiObject>();
				foreach (ManagementBaseObject item in new ManagementObjectSearcher(scope, new ObjectQuery(wql)).Get())
				{
					result.Add(new WmiObject(item));
				}
				return result;
			}
		}

		// A WMI object whose properties are read late-bound by name, for example obj.Version.
		public sealed class WmiObject : DynamicObject
		{
			private readonly ManagementBaseObject item;

			public WmiObject(ManagementBaseObject item)
			{
				this.item = item;
			}

			public override bool TryGetMember(GetMemberBinder binder, out object result)
			{
				result = item[binder.Name] ?? DBNull.Value;
				return true;
			}
		}
	}
}
