/*
 * Reaches Hyper-V hosts for the report collectors: an SMB session to the host's IPC$ share through
 * mpr.dll, an ICMP ping, and a WMI read of every VM's state. Exceptions are logged through
 * mGlob.WriteToLog and end as false or an empty result instead of reaching the caller; the hosting
 * and version checks pass straight through to mGlob.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using System.Text;
using Microsoft.VisualBasic.CompilerServices;

namespace Hyper_V_Suite_Common
{
	// Host helpers of the report collectors (009).
	public static class Utilities
	{
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		private struct NETRESOURCE
		{
			public int dwScope;
			public int dwType;
			public int dwDisplayType;
			public int dwUsage;
			public string lpLocalName;
			public string lpRemoteName;
			public string lpComment;
			public string lpProvider;
		}

		[DllImport("mpr.dll", EntryPoint = "WNetAddConnection2W", CharSet = CharSet.Unicode)]
		private static extern int WNetAddConnection2(ref NETRESOURCE netResource, string password, string userName, int flags);

		// Opens an SMB session to \\host\IPC$ with the given account (Windows only), so that the
		// host's administrative shares can be read. retCode gets the Windows error code, 0 on success.
		public static bool EstablishSession(string host, string userName, string password, ref int retCode, long flags)
		{
			try
			{
				// dwType 0 asks for any resource type, and with no local name the share is
				// connected without a drive letter; the account goes to the call, not the
				// structure.
				var resource = new NETRESOURCE { dwType = 0, lpRemoteName = "\\\\" + host + "\\IPC$" };
				retCode = WNetAddConnection2(ref resource, password, userName, (int)flags);
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				retCode = Microsoft.VisualBasic.Information.Err().Number;
				mGlob.WriteToLog(retCode, host + "   " + exc.Message, "Common-Utilities", "EstablishSession");
				ProjectData.ClearProjectError();
			}
			return retCode == 0;
		}

		// An 11-byte payload with a 2000 ms timeout. replyStatus gets the IPStatus of the reply.
		public static bool IsHostPinging(string host, ref long replyStatus)
		{
			try
			{
				using (var ping = new Ping())
				{
					// Send blocks for at most 2000 ms; a timeout gives false without logging,
					// while a thrown exception is logged and leaves replyStatus unchanged.
					PingReply reply = ping.Send(host, 2000, Encoding.ASCII.GetBytes("Data Buffer"), new PingOptions { DontFragment = true });
					replyStatus = (long)reply.Status;
					return reply.Status == IPStatus.Success;
				}
			}
			catch (Exception exc)
			{
				mGlob.WriteToLog(0, host + "   " + exc.Message, "Common-Utilities", "IsHostPinging");
				return false;
			}
		}

		public static bool IsHostingComputerSystem(string host, string userName, string password, string domain = "", bool isLocalCred = false)
		{
			return mGlob.IsHostingComputerSystem(host, userName, password, domain, isLocalCred);
		}

		public static string GetWindowsVersion(string host, string userName, string password)
		{
			return mGlob.GetWindowsVersion(host, userName, password);
		}

		// VM name -> state text for every VM of the host (the host's own entry is left out). The
		// namespace follows the Windows version as in mGlob.GetVMList.
		public static Dictionary<string, string> GetVMState(string host, string userName, string password, string windowsVersion, string reserved = "", object reservedObject = null)
		{
			var states = new Dictionary<string, string>();
			try
			{
				// A version such as "6.1.7601" uses the v1 namespace, while "6.2.9200" or
				// "10.0.17763" uses v2; a null version throws, is logged and yields an empty
				// dictionary.
				string ns = windowsVersion.StartsWith("6.0") || windowsVersion.StartsWith("6.1") ? "\\root\\virtualization" : "\\root\\virtualization\\v2";
				var options = new ConnectionOptions();
				// Credentials are set only for a remote host, because WMI refuses user credentials
				// on a local connection.
				if (!mGlob.ISEmpty(userName) && !string.Equals(host, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
				{
					options.Username = userName;
					options.Password = password;
				}
				var scope = new ManagementScope(new ManagementPath("\\\\" + host + ns), options);
				scope.Connect();
				foreach (ManagementBaseObject vm in new ManagementObjectSearcher(scope, new ObjectQuery("SELECT * FROM Msvm_ComputerSystem")).Get())
				{
					if (!Equals(vm["Caption"], "Hosting Computer System"))
					{
						// A later VM with the same ElementName overwrites the earlier entry; a
						// null ElementName throws and stops the loop, but entries already added
						// are still returned.
						states[vm["ElementName"].ToString()] = StateText(Convert.ToString(vm["EnabledState"]));
					}
				}
			}
			catch (Exception exc)
			{
				mGlob.WriteToLog(0, host + "   " + exc.Message, "Common-Utilities", "GetVMState");
			}
			return states;
		}

		/// <summary>
		/// Maps EnabledState codes to text, for example "32769" to "Saved"; a null or unlisted code
		/// gives an empty string.
		/// </summary>
		private static string StateText(string enabledState)
		{
			switch (enabledState)
			{
				case "2": return "Running";
				case "3": return "Turned off";
				case "4": return "Shutting Down";
				case "32768": return "Paused";
				case "32769": return "Saved";
				case "32770": return "Starting";
				case "32773": return "Saving";
				case "32774": return "Stopping";
				case "32776": return "Pausing";
				case "32777": return "Resuming";
				default: return "";
			}
		}
	}
}
