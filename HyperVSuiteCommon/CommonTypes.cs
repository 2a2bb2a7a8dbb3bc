using System.Collections.Generic;

namespace Hyper_V_Suite_Common
{
	// Base of the data collectors (008 VMMonitor/PerformanceReport, 009 VMSnapshotsInfo): the
	// state that the collector's properties and CollectData set and its report routines read.
	public class DataCollectionBase
	{
		protected string mstrAppPath;
		protected string mstrErrorLogFile;
		protected string mstrHostName;
		protected string mstrUserName;
		protected string mstrPassword;
		protected string mstrDomainName;
		protected string mstrVMName;
		protected string mstrReportID;
		protected string mstrReportDBName;
		protected string mstrResourceName;
		protected string mstrTabName;
		protected int mClientWndHandle;
		protected short miScanOption;
		protected bool mblnReportCollectionCanceled;
		protected bool mblnReportCollectionComplete;
		public string TimeStamp = string.Empty;
		public bool IS_RESOURCE_DOMAIN;
		public bool IS_RESOURCE_HOST;
		public bool IS_RESOURCE_VM;
	}

	// One performance counter instance of a host or a VM.
	public class CounterInstance
	{
		public string InstanceName { get; set; }
		public string VMName { get; set; }
		public string HostName { get; set; }
		public string CounterPath { get; set; }
		public string CounterCategory { get; set; }
		public string CounterVariable { get; set; }
		public string CounterName { get; set; }
	}

	// A host or VM whose collected counters a performance report covers.
	public class PerformanceCollection
	{
		public string HostName { get; set; }
		public string VMName { get; set; }
		public string TaskName { get; set; }
	}

	public class LoggedOnUsersDetails
	{
	}

	public class SQLExportInfo
	{
	}

	public static class Enumeration
	{
		public enum BackEndDB
		{
			Access = 0,
			MsSql = 1
		}
	}

	// The back end as 006's DataHandler tests it (0 = Access, as ADConnectionManager.BackEndDatabase).
	public enum BackendStorage
	{
		MSAccess = 0
	}
}
