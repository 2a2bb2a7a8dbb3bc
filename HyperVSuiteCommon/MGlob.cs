/*
 * Holds the suite's shared constants, global flags and per-module license values for the reports,
 * analyzer and monitor modules, plus static helpers used across the program. Data folders resolve
 * lazily: CommonAppDataPath reads the installer's state file, ConfigurationFilePath is built from
 * it, and CommonUserDataPath and CommonApplicationPath read that configuration file, falling back
 * to the shared or personal Documents folder. Database helpers drive late-bound ADO connections
 * and recordsets, taking the file-based path when ADConnectionManager.BackEndDatabase is 0 and SQL
 * Server when it is 1. AddNodes, for example, closes what it opened with the helpers of the same
 * back end. WMI helpers pick the root\virtualization or root\virtualization\v2 namespace from the
 * host's Windows version before querying Msvm_ComputerSystem, and the about dialog hands three
 * static callbacks to the licensing component.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.CodeDom;
using System.ComponentModel;
using System.Xml.Serialization;
using System.Management;
using System.Diagnostics;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Text;
using System.Security;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.Serialization.Formatters.Soap;
using System.Windows.Forms;
using mVariables = Hyper_V_Suite_Common.mVariables;
using System.Data.SqlClient;
using System.DirectoryServices;
using System.DirectoryServices.ActiveDirectory;
using ZalvaVik;
using ProductConfiguration;
using System.Drawing;

namespace Hyper_V_Suite_Common
{
	[StandardModule]
	public sealed partial class mGlob
	{
		// This module contains general & global procedures for Hyper-V Management Suite

		private const string MODULE_NAME = "PelveraVirtualizationManagementSuite-Common-mGlob";
		/// <summary>
		/// ADO's adExecuteNoRecords option: it tells Execute that the command returns no rows, so
		/// no recordset is built for the result. ZapSQLTable and ZapTableSQL pass this constant,
		/// while Zap and ZapTable pass the same value 128 as a literal.
		/// </summary>
		public const short adExecuteNoRecords = 128;
		/// <summary>
		/// Managed mirror of the structure DsGetDcName returns. GetPDCName copies it out with
		/// Marshal.PtrToStructure, so the field order and the LPWStr and U4 marshaling must stay in
		/// step with the native layout. Moving one field would shift every field after it and
		/// garble the strings that are read. Only DomainControllerName and
		/// DomainControllerAddressType are read in this code.
		/// </summary>
		private struct DOMAIN_CONTROLLER_INFO
		{
			[MarshalAs(UnmanagedType.LPWStr)]
			public string DomainControllerName;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string DomainControllerAddress;
			[MarshalAs(UnmanagedType.U4)]
			public DsAddressType DomainControllerAddressType;
			public Guid DomainGuid;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string DomainName;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string DnsForestName;
			[MarshalAs(UnmanagedType.U4)]
			public DsGetDcNameFlags Flags;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string DcSiteName;
			[MarshalAs(UnmanagedType.LPWStr)]
			public string ClientSiteName;
		}

		/// <summary>
		/// Argument block for SHAppBarMessage, passed by reference so that the shell can write back
		/// into it. With ABM_GETTASKBARPOS the shell fills rc with the taskbar rectangle. The field
		/// order must match the native structure.
		/// </summary>
		public struct APPBARDATA
		{
			public int cbSize;
			public int hwnd;
			public int uCallbackMessage;
			public int uEdge;
			public RECT rc;
			public int lParam;
		}

		public enum AuthenticationMode
		{
			WindowsAuthentication,
			SQLAuthentication
		}
		/// <summary>
		/// Argument block for SHBrowseForFolder. ActivateDlg sets only hWndOwner and ulFlags and
		/// leaves every other field zero, so the dialog gets no custom root folder, no title text
		/// and no callback.
		/// </summary>
		public struct BrowseInfo
		{
			public int hWndOwner;
			public int pIDLRoot;
			public int pszDisplayName;
			public int lpszTitle;
			public int ulFlags;
			public int lpfnCallback;
			public int lParam;
			public int iImage;
		}
		/// <summary>
		/// The values are assigned straight to the ADO CursorLocation property in OpenRecordSet and
		/// OpenRecordsetExWithLocation, so they must keep ADO's numbering. CLUseClient is an alias
		/// of adUseClient, and both are 3.
		/// </summary>
		public enum CursorLocationEnum
		{
			// Summary:
			//     Uses a client-side cursor. Client-side cursors are supplied by a local
			//     cursor library. Because the data is already on the client, fetching and
			//     sorting operations on the fetched data can be provided without network
			//     or database traffic.
			adUseClient = 3,
			//
			// Summary:
			//     Default. Uses a server-side cursor. Server-side cursors are supplied
			//     by the database.
			adUseServer = 2,
			CLUseClient = 3
		}
		/// <summary>
		/// The values are written to the ADO CursorType property or passed as the cursor argument
		/// of Recordset.Open, so each member must keep ADO's number.
		/// </summary>
		public enum CursorTypeEnum
		{
			// Summary:
			//     Uses a forward-only cursor. Identical to a static cursor, except that
			//     you can only scroll forward through records. This improves performance
			//     when you need to make only one pass through a Recordset.
			adOpenForwardOnly = 0,
			//
			// Summary:
			//     Uses a keyset cursor. Like a dynamic cursor, except that you can't see
			//     records that other users add, although records that other users delete
			//     are inaccessible from your Recordset. Data changes by other users are
			//     still visible.
			adOpenKeyset = 1,
			//
			// Summary:
			//     Uses a dynamic cursor. Additions, changes, and deletions by other users
			//     are visible, and all types of movement through the Recordset are allowed,
			//     except for bookmarks, if the provider doesn't support them.
			adOpenDynamic = 2,
			//
			// Summary:
			//     Uses a static cursor. A static copy of a set of records that you can
			//     use to find data or generate reports. Additions, changes, or deletions
			//     by other users are not visible.
			adOpenStatic = 3,
			// The provider's default cursor (ADO's adOpenUnspecified).
			CTUseODBCSettings = -1
		}
		public enum DatabaseOption
		{
			MDB,
			SQL
		}
		/// <summary>
		/// ShowAboutDialog casts the licensing component's evaluation result to this enum, so
		/// position matters: Expired is 0, Eval 1, Full 2, NFR 3, Corporate 4 and Consulting 5.
		/// </summary>
		public enum EvalTypeEnum
		{
			Expired,
			Eval,
			Full,
			NFR,
			Corporate,
			Consulting
		}
		/// <summary>
		/// Lock values go to ADO's LockType property or to the lock argument of Recordset.Open.
		/// LTReadOnly and LTOptimistic are aliases that share the numbers 1 and 3 with
		/// adLockReadOnly and adLockOptimistic.
		/// </summary>
		public enum LockTypeEnum
		{
			adLockReadOnly = 1,
			adLockPessimistic = 2,
			adLockOptimistic = 3,
			adLockBatchOptimistic = 4,
			LTReadOnly = 1,
			LTOptimistic = 3
		}
		/// <summary>
		/// ShowAll is 0 and LicensedModules is 1. The database settings writers store the module
		/// choice as a string whose default, "ShowAll", matches the name of the first member.
		/// </summary>
		public enum MoudlesShowOption
		{
			ShowAll = 0,
			LicensedModules = 1
		}
		public enum ObjectType
		{
			User = 1,
			Group = 2,
			WellKnownSid = 3
		}
		/// <summary>
		/// Four ints in left, top, right, bottom order, the Win32 RECT layout that APPBARDATA
		/// embeds as rc.
		/// </summary>
		public struct RECT
		{
			public int Left_Renamed;
			public int Top;
			public int Right_Renamed;
			public int Bottom;
		}
		/// <summary>
		/// Only two distinct values exist. SingleDB and ePropertyBased are 0, while MultipleDB,
		/// StorePerComputer and eConstant are 1. GetDBNameForSQL compares against SingleDB and
		/// MultipleDB, so each alias takes the branch of the value it shares.
		/// </summary>
		public enum SQLDatabaseCreation
		{
			SingleDB,
			MultipleDB,
			StorePerComputer = MultipleDB,
			ePropertyBased = SingleDB,
			eConstant = MultipleDB
		}
		public enum ServerEnumeration
		{
			BrowserService,
			ActiveDirectory
		}
		public enum TaskTypeEnum
		{
			TaskTypeUnknown = -1,
			TaskTypeStandard = 0,
			TaskTypeBuiltin = 1
		}
		/// <summary>
		/// The address kinds reported in DomainControllerAddressType. The uint base matches the U4
		/// marshaling of that field, and GetPDCName sets its DNS flag only for DS_INET_ADDRESS.
		/// </summary>
		private enum DsAddressType : uint
		{
			DS_INET_ADDRESS = 1,
			DS_NETBIOS_ADDRESS = 2
		}
		/// <summary>
		/// Each member is a single bit of an Active Directory userAccountControl flag word, so
		/// values combine with bitwise OR and are tested with AND. For example,
		/// ADS_UF_ACCOUNTDISABLE | ADS_UF_NORMAL_ACCOUNT is 0x202.
		/// </summary>
		public enum UserFlagEnum
		{
			ADS_UF_SCRIPT = 1,
			ADS_UF_ACCOUNTDISABLE = 2,
			ADS_UF_HOMEDIR_REQUIRED = 8,
			ADS_UF_LOCKOUT = 0x10,
			ADS_UF_PASSWD_NOTREQD = 0x20,
			ADS_UF_PASSWD_CANT_CHANGE = 0x40,
			ADS_UF_ENCRYPTED_TEXT_PASSWORD_ALLOWED = 0x80,
			ADS_UF_TEMP_DUPLICATE_ACCOUNT = 0x100,
			ADS_UF_NORMAL_ACCOUNT = 0x200,
			ADS_UF_INTERDOMAIN_TRUST_ACCOUNT = 0x800,
			ADS_UF_WORKSTATION_TRUST_ACCOUNT = 0x1000,
			ADS_UF_SERVER_TRUST_ACCOUNT = 0x2000,
			ADS_UF_DONT_EXPIRE_PASSWD = 0x10000,
			ADS_UF_MNS_LOGON_ACCOUNT = 0x20000,
			ADS_UF_SMARTCARD_REQUIRED = 0x40000,
			ADS_UF_TRUSTED_FOR_DELEGATION = 0x80000,
			ADS_UF_NOT_DELEGATED = 0x100000,
			ADS_UF_USE_DES_KEY_ONLY = 0x200000,
			ADS_UF_DONT_REQUIRE_PREAUTH = 0x400000,
			ADS_UF_PASSWORD_EXPIRED = 0x800000,
			ADS_UF_TRUSTED_TO_AUTHENTICATE_FOR_DELEGATION = 0x1000000,
			ADS_UF_PARTIAL_SECRETS_ACCOUNT = 0x4000000
		}
		/// <summary>
		/// Backing type of the per-module eval type properties. The first member,
		/// FENNODEXEvalTypeExpired, is 0, so a module whose eval type was never assigned reads as
		/// expired.
		/// </summary>
		public enum FENNODEXEvalType
		{
			FENNODEXEvalTypeExpired,
			FennodexEvalTypeEval,
			FennodexEvalTypeFull,
			FennodexEvalTypeFullFeature,
			FennodexEvalTypeCorporate,
			FennodexEvalTypeConsulting,
			FennodexEvalTypeFree
		}
		/// <summary>
		/// Flags for DsGetDcName. The enum is int-based, so the top bit DS_RETURN_FLAT_NAME,
		/// 0x80000000, is written as -2147483648, which is the same bit pattern. GetPDCName passes
		/// DS_FLAGS_NONE.
		/// </summary>
		private enum DsGetDcNameFlags
		{
			DS_FLAGS_NONE = 0x0,
			DS_FORCE_REDISCOVERY = 0x1,
			DS_DIRECTORY_SERVICE_REQUIRED = 0x10,
			DS_DIRECTORY_SERVICE_PREFERRED = 0x20,
			DS_GC_SERVER_REQUIRED = 0x40,
			DS_PDC_REQUIRED = 0x80,
			DS_BACKGROUND_ONLY = 0x100,
			DS_IP_REQUIRED = 0x200,
			DS_KDC_REQUIRED = 0x400,
			DS_TIMESERV_REQUIRED = 0x800,
			DS_WRITABLE_REQUIRED = 0x1000,
			DS_GOOD_TIMESERV_PREFERRED = 0x2000,
			DS_AVOID_SELF = 0x4000,
			DS_ONLY_LDAP_NEEDED = 0x8000,
			DS_IS_FLAT_NAME = 0x10000,
			DS_IS_DNS_NAME = 0x20000,
			DS_RETURN_DNS_NAME = 0x40000000,
			DS_RETURN_FLAT_NAME = -2147483648
		}
		/// <summary>
		/// The message code for SHAppBarMessage that asks for the taskbar's bounding rectangle.
		/// </summary>
		public const short ABM_GETTASKBARPOS = 5;
		/// <summary>
		/// The classic Windows path limit in characters. ActivateDlg sizes its path buffer with the
		/// same value as a literal.
		/// </summary>
		public const short MAX_PATH = 260;
		public const long EVAL_RECORD_COUNT = 10L;
		/// <summary>
		/// The base of the tree-view message range, 0x1100. TVM_GETTOOLTIPS below is TV_FIRST + 25,
		/// which is 4377.
		/// </summary>
		public const short TV_FIRST = 4352;
		public const int TVM_GETTOOLTIPS = 4377;
		/// <summary>
		/// The index for GetWindowLong that returns a window's style bits. WS_DISABLED, 0x08000000,
		/// is the style bit to test on that result with a bitwise AND.
		/// </summary>
		public const short GWL_STYLE = -16;
		public const int WS_DISABLED = 134217728;
		public const string SHARES_ENUMERATION_TABNAME = "Reports-Enumeration-Shares";
		public const string USERGROUP_ENUMERATION_TABNAME = "Reports-Enumeration-UserGroups";
		public const string ALL_SUBFOLDERS = "All";
		public const string NOT_APPLICABLE = "Not Applicable";
		/// <summary>
		/// The same flag value that ActivateDlg writes into BrowseInfo.ulFlags as the literal 1.
		/// </summary>
		public const short BIF_RETURNONLYFSDIRS = 1;
		public const string VersionNumber = "2.0";
		public const string DefaultCaption = "Pelvera Virtualization Management Suite";
		public const string REPORT_MODULE = "VM Reports";
		public const string REPORT_MODULE_VERSION = "1.1.0";
		public const string ANALYZER_MODULE = "VM Performance Analyzer";
		public const string ANALYZER_MODULE_VERSION = "1.0.0";
		public const string MONITOR_MODULE = "VM Performance Monitor";
		public const string MONITOR_MODULE_VERSION = "1.0.0";
		public const string CopyRight = "Copyright © 2015-2016 Pelvera Software Systems Private Limited. All Rights Reserved.";
		public const string SEPERATOR = "*$^&@";
		public const string PROFILE_SETTINGS = "ProfileDetails.xml";
		public const string SQL_SERVER_SETTINGS = "SQLServerDetails.xml";
		public const string EMAIL_SETTINGS = "EmailSettings.xml";
		public const string CONFIG_FILE = "HyperVManagementSuiteConfiguration.xml";
		public const string SCHEDULER_NAME = "HyperVManagementSuiteSchedule.exe";
		public const string HYPERV_SUITE = "PelveraVirtualizationManagementSuite";
		/// <summary>
		/// The static constructor does not set this, so it stays null until it is assigned.
		/// </summary>
		public static string VIRTUALIZATIONSQLDBNAME;
		public const string MAIN_DB = "MainDB";
		public const string INFO_DB = "Info";
		public const string DOM_DB = "StandardDom";
		public const string RES_DB = "Resource";
		public const string BR_DB = "BR";
		public const string TEMPSCH_DB = "Info";
		public const string ENUMERATOR_DB = "Enumeration";
		public const string EVAL_DB = "Eval";
		public const string SELECT_SERVER = "--SELECT A WORKSTATION--";
		public const string SELECT_DC = "--SELECT A DC--";
		public const string COMMA = ",";
		public const string DATABASE_PROFILE = "DATABASEPROFILE";
		public const string DATABASE_PROFILE_FILE = "DATABASEPROFILE.XML";
		public const string DATABASE_DETAILS = "Database Details";
		public const string SQL_DATABASE = "SQL";
		public const string MDB_DATABASE = "MDB";
		public const string SCHEDULE_DETAILS = "Schedules.XML";
		public const string SCHEDULE_PROFILE = "Schedules";
		public const string SCHEDULES = "Database Details";
		public const string REPORT_ID = "Report255";
		public const string ENTERPRISE_PROFILE_DB_NAME = "SavedProfiles.dat";
		public const string ENTERPRISE_PROFILE_HOSTS_DB_NAME = "Hosts.lst";
		public const string ENTERPRISE_USER_PROFILE_DATABASE = "SavedUserProfile.dat";
		public const string ENTERPRISE_USER_PROFILE_HOSTS_DB_NAME = "UserprofileHost.lst";
		public const string APPDATA_FOLDER = "Pelvera Virtualization Management Suite";
		public const string Hyper_V_APP_PATH = "Pelvera Virtualization Management Suite";
		public const string UNSAVED_SEARCH = "<New search(unsaved)>";
		public const string SCANPROF_SHARE = "SCPRSHARE";
		public const string SCANPROF_COMPUTER = "SCPRCOMP";
		public const string SCANPROF_USER = "SCPRUSER";
		public const string gstrProductLongName = "Pelvera Virtualization Management Suite";
		public const string gstrProductShortName = "PelveraVirtualizationManagementSuite";
		/// <summary>
		/// Assigned in the static constructor with a trailing space, which callers receive as part
		/// of the text.
		/// </summary>
		public static string PRODUCT_NAME;
		public const string CONTACT = "Email: support@virtsuite.example   Web: www.virtsuite.example";
		public const string DC_KEY = "DC";
		public const string WK_KEY = "WKC";
		public const string DC_TEXT = "Domain Controllers";
		public const string WK_TEXT = "Servers/Workstations";
		public const string VM_TEXT = "VM";
		public const string HOST_TEXT = "HOST";
		public const string SCANPROFILE_ROOT = "SCANROOT";
		public const string SCANPROFILE_USER_ROOT = "SCANUSERROOT";
		public const string ROOT_SCAN = "rootscan";
		public const string EMPTY_PROFILE = "<No Profile found.>";
		public const string DACL = "DACL";
		public const string SACL = "SACL";
		public const string SUCCESS = "Success";
		public const string FAILURE = "Failure";
		public const string BOTH = "Both Success and Failure";
		public const string PROCESS_FILE = "Validation Info.txt";
		public const string TASK_INFO = "TaskInfo.txt";
		public const string TASK_STATUS = "TaskStatus.txt";
		public const string PRE_EXCEL_2007 = "Pre-Excel 2007";
		public const string POST_EXCEL_2007 = "Excel 2007 and above";
		public const string PRE_EXCEL = "PRE";
		public const string POS_EXCEL = "POS";
		public const string HTML_EXPORT = "HTML";
		public const string CSV_EXPORT = "CSV";
		public const string XLS_EXPORTX = "XLSX";
		public const string XLS_EXPORT = "XLS";
		public const string SQL_EXPORT = "SQL";
		public const string ScanComputerProfile = "SavedProfiles";
		public const string ScanComputerProfile_DB = "SavedProfiles.dat";
		public const string MONITOR_SCHEDULE_DETAILS = "MonitorSchedules.XML";
		public const string MONITOR_INFO_DB = "MonitorInfo";
		public const string DOMAIN_SHARES = "Domains - Shares";
		public const string DOMAIN_SERVER_SHARES = "Shares and Resources-Shares";
		public const string DOMAIN_SERVER_SHARES_DUPLICATE = "Shares and Resources - Shares";
		public const string DOMAIN_SERVER_FOLDERS = "Shares and Resources - Folders";
		public const string DOMAIN_SERVER_FILES = "Shares and Resources - Files";
		public const string BUILTIN_SHARES = "List of Shares";
		public const string BUILTIN_SHARES_PERMISSION = "List of Shares with permissions";
		public static string gSource;
		public static string ReportName;
		public static DateTime TreeLastRefreshed;
		public static short GI_ActiveWindows;
		public static bool Processing;
		public static int glNumLicenses;
		public static bool isReportCancelled;
		public static bool IsFirstTimeLoad;
		/// <summary>
		/// Delegate type of the test event below. It takes no arguments and returns nothing.
		/// </summary>
		public delegate void testEventHandler();
		private static string strTempValue;
		public const string BYDATE = "By Date";
		public const string ByREPORT = "By reports";
		/// <summary>
		/// Backing store for the test event's invocation list. The synchronized add and remove
		/// accessors replace it with a combined or reduced delegate.
		/// </summary>
		private static testEventHandler testEvent;
		public static string strmailsubject;
		public static string strfromaddress;
		public static string strmailbody;
		public static string strmailserver;
		private static bool _isInputAlreadyGiven;
		private static bool _stopMerge;
		public static SQLExportInfo objSQLExportInfo;
		public const string UNKNOWN_ACCOUNT = "Unknown Account";
		public const string NTFS_MDB_DOMAIN_QUERY = "Select * from [tblDomains]";
		public const string NTFS_MDB_COMPUTER_QUERY = "Select * from [tblServers]";
		public static string gstrModuleName;
		public static string gstrModuleversion;
		public const string gStr_EvalRequest = " Please purchase the product to activate all features. Thank you for evaluating PelveraVirtualizationManagementSuite.";
		public static string GStr_EvalExpMesg;
		public static short giMaxEvalDays;
		public static short giNthEvalDay;
		public static bool gblnEvalExpired;
		public static bool blnIsPathChanged;
		public static bool GB_IsCorporate;
		public static int iEnumerationMode;
		/// <summary>
		/// Backing fields for the schedule flag and the per-module license properties below. Each
		/// property reads and writes its field with no checks, so a field that was never assigned
		/// reads as its type default: false, 0, null or FENNODEXEvalTypeExpired.
		/// </summary>
		private static bool __IsSchedule;
		private static FENNODEXEvalType _gFennodexReportsEvalType;
		private static bool _GB_ReportsFullVersion;
		private static string _gstr_ReportsEvalMesg;
		private static string _gstrReportsCustomerName;
		private static string _gstrReportsLicenseDescription;
		private static string _gstrReportsLicenseDisplayName;
		private static string _gstrReportsLicenseType;
		public static string GstrReports_EvalExpMesg;
		public static short giMaxReportsEvalDays;
		public static short giNthReportsEvalDay;
		public static bool gblnReportsEvalExpired;
		public static bool blnIsReportsPathChanged;
		public static bool GB_IsReportsCorporate;
		private static long _gstrReportsRecordLimit;
		private static int _gstrReportHostLimit;
		private static FENNODEXEvalType _gFennodexAnalyzerEvalType;
		private static bool _GB_AnalyzerFullVersion;
		private static string _gstr_AnalyzerEvalMesg;
		private static string _gstrAnalyzerCustomerName;
		private static string _gstrAnalyzerLicenseDescription;
		private static string _gstrAnalyzerLicenseDisplayName;
		private static string _gstrAnalyzerLicenseType;
		public static string GstrAnalyzer_EvalExpMesg;
		public static short giMaxAnalyzerEvalDays;
		public static short giNthAnalyzerEvalDay;
		public static bool gblnAnalyzerEvalExpired;
		public static bool blnIsAnalyzerPathChanged;
		public static bool GB_IsAnalyzerCorporate;
		private static long _gstrAnalyzerRecordLimit;
		private static int _gstrAnalyzerHostLimit;
		private static FENNODEXEvalType _gFennodexMonitorEvalType;
		private static bool _GB_MonitorFullVersion;
		private static string _gstr_MonitorEvalMesg;
		private static string _gstrMonitorCustomerName;
		private static string _gstrMonitorLicenseDescription;
		private static string _gstrMonitorLicenseDisplayName;
		private static string _gstrMonitorLicenseType;
		public static string GstrMonitor_EvalExpMesg;
		public static short giMaxMonitorEvalDays;
		public static short giNthMonitorEvalDay;
		public static bool gblnMonitorEvalExpired;
		public static bool blnIsMonitorPathChanged;
		public static bool GB_IsMonitorCorporate;
		private static int _gstrMonitorHostLimit;
		/// <summary>
		/// Caches for the resolved data folders. A null or empty value means the folder is not
		/// resolved yet, and the matching property fills it on its next read.
		/// </summary>
		private static string _commonAppDataPath;
		private static string _commonUserDataPath;
		private static string _commonApplicationPath;
		/// <summary>
		/// The ConfigurationFilePath setter writes this field, but the getter rebuilds it on every
		/// read.
		/// </summary>
		private static string _configurationFilePath;
		private static int _EvalRestrictioncount;
		/// <summary>
		/// Typed delegates for the licensing component's callbacks. They are created once in the
		/// static constructor and handed to that component by ShowAboutDialog.
		/// </summary>
		private static Fennodex_LicEvaluation.AppDataFolderChangeCallback appDataFolderChangeCallback;
		private static Fennodex_LicEvaluation.LicenseActivatedCallback licenseActivatedCallback;
		private static Fennodex_LicEvaluation.UpgradeCallback upgradeCallback;
		/// <summary>
		/// Full path of the data folder that user settings were last copied or moved out of. It
		/// starts empty, and OnAppDataFolderChange sets it only after the user confirms the
		/// settings dialog.
		/// </summary>
		private static string previousAppDataFolder;
		/// <summary>
		/// Binds the ANSI entry point ShellExecuteA. VBByRefStr passes each string by reference in
		/// the VB runtime's way, so the native side can write back into it. Under the Win32
		/// contract, a return value above 32 means success.
		/// </summary>
		[DllImport("shell32.dll", EntryPoint = "ShellExecuteA", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true )]
		public static extern int ShellExecute(int hwnd, [MarshalAs(UnmanagedType.VBByRefStr)]ref string lpOperation, [MarshalAs(UnmanagedType.VBByRefStr)]ref string lpFile, [MarshalAs(UnmanagedType.VBByRefStr)]ref string lpParameters, [MarshalAs(UnmanagedType.VBByRefStr)]ref string lpDirectory, int nShowCmd);
		/// <summary>
		/// The shell reads the message code and fills fields of pData in place, which is why the
		/// structure is passed by reference.
		/// </summary>
		[DllImport("shell32.dll", EntryPoint = "SHAppBarMessage", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		private static extern int SHAppBarMessage(int dwMessage, ref APPBARDATA pData);
		/// <summary>
		/// Returns the item ID list of the chosen folder as an int handle, or 0 when the user
		/// cancels. The caller owns that list and frees it with CoTaskMemFree.
		/// </summary>
		[DllImport("shell32", EntryPoint = "SHBrowseForFolder", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int SHBrowseForFolder(ref BrowseInfo lpbi);
		/// <summary>
		/// Frees memory from the COM task allocator, such as the item ID list that
		/// SHBrowseForFolder returns.
		/// </summary>
		[DllImport("ole32.dll", EntryPoint = "CoTaskMemFree", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern void CoTaskMemFree(int hMem);
		/// <summary>
		/// Writes the file-system path for an item ID list into lpBuffer. The buffer must already
		/// hold at least MAX_PATH characters.
		/// </summary>
		[DllImport("shell32", EntryPoint = "SHGetPathFromIDList", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int SHGetPathFromIDList(int pidList, [MarshalAs(UnmanagedType.VBByRefStr)]ref string lpBuffer);
		/// <summary>
		/// Passing a window handle stops that window from repainting, and passing 0 releases the
		/// lock. Windows allows only one locked window at a time.
		/// </summary>
		[DllImport("user32", EntryPoint = "LockWindowUpdate", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int LockWindowUpdate(int hwndLock);
		[DllImport("user32", EntryPoint = "SetParent", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int SetParent(int hWndChild, int hWndNewParent);
		/// <summary>
		/// Overload for messages whose lParam is a string, marshaled as an ANSI BSTR.
		/// </summary>
		[DllImport("user32", EntryPoint = "SendMessageA", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true )]
		public static extern int SendMessage(int hwnd, int wMsg, int wParam, [MarshalAs(UnmanagedType.AnsiBStr)]ref string lParam);
		/// <summary>
		/// Overload for messages whose lParam points to a number that the receiving window reads or
		/// fills.
		/// </summary>
		[DllImport("user32", EntryPoint = "SendMessageA", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int SendMessage(int hwnd, int wMsg, int wParam, ref long lParam);
		/// <summary>
		/// Binds GetWindowLongA. With GWL_STYLE it returns the window's style bits as a 32-bit
		/// value.
		/// </summary>
		[DllImport("user32", EntryPoint = "GetWindowLongA", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int GetWindowLong(int hwnd, int nIndex);
		[DllImport("user32", EntryPoint = "EnableWindow", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int EnableWindow(int hwnd, int fEnable);
		[DllImport("user32", EntryPoint = "ReleaseCapture", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int ReleaseCapture();
		[DllImport("user32", EntryPoint = "HideCaret", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int HideCaret(int hwnd);
		[DllImport("user32", EntryPoint = "ShowCaret", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern int ShowCaret(int hwnd);
		/// <summary>
		/// pszPath must have room for MAX_PATH characters, and RetrieveDataFromConfiguration passes
		/// a builder with capacity 300. A return value of 0 means success.
		/// </summary>
		[DllImport("shell32.dll", EntryPoint = "SHGetFolderPath")]
		private static extern int SHGetFolderPath(IntPtr hwndOwner, int nFolder, IntPtr hToken, int dwFlags, StringBuilder pszPath);
		/// <summary>
		/// GetPDCName passes empty strings for the computer and site and 0 for domainGuid. On
		/// success the call returns 0 and writes a buffer address into domainControllerInfo, which
		/// the caller must free with NetApiBufferFree.
		/// </summary>
		[DllImport("Netapi32.dll", EntryPoint = "DsGetDcName", CharSet = CharSet.Unicode)]
		private static extern int DsGetDcName(string computerName, string domainName, int domainGuid, string siteName, DsGetDcNameFlags flags, ref IntPtr domainControllerInfo);
		[DllImport("Netapi32.dll", EntryPoint = "NetApiBufferFree")]
		private static extern int NetApiBufferFree(IntPtr buffer);
		/// <summary>
		/// The account and domain counts are in/out values. The caller passes the buffer sizes in
		/// characters and gets back either the lengths written or, when the buffers were too small,
		/// the lengths needed. use receives the SID_NAME_USE code.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "LookupAccountSidA", ExactSpelling = true  , CharSet = CharSet.Ansi   , SetLastError = true  )]
		public static extern bool LookupAccountSid([MarshalAs(UnmanagedType.VBByRefStr)]ref string systemName, byte[] psid, [MarshalAs(UnmanagedType.VBByRefStr)]ref string accountName, ref int cbAccount, [MarshalAs(UnmanagedType.VBByRefStr)]ref string domainName, ref int cbDomainName, ref int use);
		/// <summary>
		/// CharSet.Auto picks the Unicode or ANSI form. cbSid and cchReferencedDomainName behave
		/// like the counts of LookupAccountSid: a buffer that is too small yields false together
		/// with the sizes needed.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "LookupAccountName", CharSet = CharSet.Auto, SetLastError = true )]
		public static extern bool LookupAccountName([MarshalAs(UnmanagedType.VBByRefStr)]ref string lpSystemName, [MarshalAs(UnmanagedType.VBByRefStr)]ref string lpAccountName, IntPtr Sid, ref int cbSid, [MarshalAs(UnmanagedType.VBByRefStr)]ref string lpReferenceDomainName, ref int cchReferencedDomainName, ref int peUse);
		/// <summary>
		/// Converts a binary SID to its S-1-... text form and returns that text as an unmanaged
		/// pointer in ptrSid.
		/// </summary>
		[DllImport("advapi32.dll", EntryPoint = "ConvertSidToStringSid", CharSet = CharSet.Auto, SetLastError = true )]
		public static extern bool ConvertSidToStringSid(IntPtr pSID, ref IntPtr ptrSid);
		/// <summary>
		/// Runs once before the first use of any member. It leaves the mail strings and
		/// strTempValue as empty strings rather than null, sets every PathChanged flag to false,
		/// and sets the restriction count to 0.
		/// </summary>
		static mGlob()
		{
			PRODUCT_NAME = "Pelvera Virtualization Management Suite ";
			IsFirstTimeLoad = false;
			strTempValue = string.Empty;
			strmailsubject = string.Empty;
			strfromaddress = string.Empty;
			strmailbody = string.Empty;
			strmailserver = string.Empty;
			blnIsPathChanged = false;
			iEnumerationMode = 0; // Set default as  BrowserService
			blnIsReportsPathChanged = false;
			blnIsAnalyzerPathChanged = false;
			blnIsMonitorPathChanged = false;
			EvalRestrictioncount = 0;
			// The callbacks are held in static fields so the delegates passed to the licensing
			// component stay reachable for the life of the process.
			appDataFolderChangeCallback = OnAppDataFolderChange;
			licenseActivatedCallback = OnLicenseActivated;
			upgradeCallback = new Fennodex_LicEvaluation.UpgradeCallback(OnProductUpgrade);
			previousAppDataFolder = string.Empty;
		}

		/// <summary>
		/// The add and remove accessors are synchronized on the type, so concurrent subscriptions
		/// do not lose a handler. Removing a handler that was never added leaves the list as it
		/// was.
		/// </summary>
		public static event testEventHandler test
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				testEvent = (testEventHandler) System.Delegate.Combine(testEvent, value);
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				testEvent = (testEventHandler) System.Delegate.Remove(testEvent, value);
			}
		}

		/// <summary>
		/// Wraps __IsSchedule. IsSchedule further down wraps this property, so both names read and
		/// write the same field.
		/// </summary>
		public static bool _IsSchedule
		{
			get
			{
				bool result = __IsSchedule;
				return result;
			}
			set
			{
				__IsSchedule = value;
			}
		}

		/// <summary>
		/// License values for the Reports module. These properties, like the Analyzer and Monitor
		/// groups after them, only store what a caller assigns, and nothing in this code derives
		/// one of them from another.
		/// </summary>
		public static FENNODEXEvalType gFennodexReportsEvalType
		{
			get
			{
				var result = _gFennodexReportsEvalType;
				return result;
			}
			set
			{
				_gFennodexReportsEvalType = value;
			}
		}
		public static bool GB_ReportsFullVersion
		{
			get
			{
				bool result = _GB_ReportsFullVersion;
				return result;
			}
			set
			{
				_GB_ReportsFullVersion = value;
			}
		}
		public static string gstr_ReportsEvalMesg
		{
			get
			{
				string result = _gstr_ReportsEvalMesg;
				return result;
			}
			set
			{
				_gstr_ReportsEvalMesg = value;
			}
		}
		public static string gstrReportsCustomerName
		{
			get
			{
				string result = _gstrReportsCustomerName;
				return result;
			}
			set
			{
				_gstrReportsCustomerName = value;
			}
		}
		public static string gstrReportsLicenseDescription
		{
			get
			{
				string result = _gstrReportsLicenseDescription;
				return result;
			}
			set
			{
				_gstrReportsLicenseDescription = value;
			}
		}
		public static string gstrReportsLicenseDisplayName
		{
			get
			{
				string result = _gstrReportsLicenseDisplayName;
				return result;
			}
			set
			{
				_gstrReportsLicenseDisplayName = value;
			}
		}
		public static string gstrReportsLicenseType
		{
			get
			{
				string result = _gstrReportsLicenseType;
				return result;
			}
			set
			{
				_gstrReportsLicenseType = value;
			}
		}
		/// <summary>
		/// Held as a long, while the host limit next to it is an int.
		/// </summary>
		public static long gstrReportsRecordLimit
		{
			get
			{
				long result = _gstrReportsRecordLimit;
				return result;
			}
			set
			{
				_gstrReportsRecordLimit = value;
			}
		}
		public static int gstrReportHostLimit
		{
			get
			{
				var result = _gstrReportHostLimit;
				return result;
			}
			set
			{
				_gstrReportHostLimit = value;
			}
		}
		/// <summary>
		/// License values for the Analyzer module. It has the same set of members as the Reports
		/// group.
		/// </summary>
		public static FENNODEXEvalType gFennodexAnalyzerEvalType
		{
			get
			{
				var result = _gFennodexAnalyzerEvalType;
				return result;
			}
			set
			{
				_gFennodexAnalyzerEvalType = value;
			}
		}
		public static bool GB_AnalyzerFullVersion
		{
			get
			{
				bool result = _GB_AnalyzerFullVersion;
				return result;
			}
			set
			{
				_GB_AnalyzerFullVersion = value;
			}
		}
		public static string gstr_AnalyzerEvalMesg
		{
			get
			{
				string result = _gstr_AnalyzerEvalMesg;
				return result;
			}
			set
			{
				_gstr_AnalyzerEvalMesg = value;
			}
		}
		public static string gstrAnalyzerCustomerName
		{
			get
			{
				string result = _gstrAnalyzerCustomerName;
				return result;
			}
			set
			{
				_gstrAnalyzerCustomerName = value;
			}
		}
		public static string gstrAnalyzerLicenseDescription
		{
			get
			{
				string result = _gstrAnalyzerLicenseDescription;
				return result;
			}
			set
			{
				_gstrAnalyzerLicenseDescription = value;
			}
		}
		public static string gstrAnalyzerLicenseDisplayName
		{
			get
			{
				string result = _gstrAnalyzerLicenseDisplayName;
				return result;
			}
			set
			{
				_gstrAnalyzerLicenseDisplayName = value;
			}
		}
		public static string gstrAnalyzerLicenseType
		{
			get
			{
				var result = _gstrAnalyzerLicenseType;
				return result;
			}
			set
			{
				_gstrAnalyzerLicenseType = value;
			}
		}
		public static long gstrAnalyzerRecordLimit
		{
			get
			{
				var result = _gstrAnalyzerRecordLimit;
				return result;
			}
			set
			{
				_gstrAnalyzerRecordLimit = value;
			}
		}
		public static int gstrAnalyzerHostLimit
		{
			get
			{
				var result = _gstrAnalyzerHostLimit;
				return result;
			}
			set
			{
				_gstrAnalyzerHostLimit = value;
			}
		}
		/// <summary>
		/// License values for the Monitor module. This group has a host limit but no record limit.
		/// </summary>
		public static FENNODEXEvalType gFennodexMonitorEvalType
		{
			get
			{
				var result = _gFennodexMonitorEvalType;
				return result;
			}
			set
			{
				_gFennodexMonitorEvalType = value;
			}
		}
		public static bool GB_MonitorFullVersion
		{
			get
			{
				bool result = _GB_MonitorFullVersion;
				return result;
			}
			set
			{
				_GB_MonitorFullVersion = value;
			}
		}
		public static string gstr_MonitorEvalMesg
		{
			get
			{
				string result = _gstr_MonitorEvalMesg;
				return result;
			}
			set
			{
				_gstr_MonitorEvalMesg = value;
			}
		}
		public static string gstrMonitorCustomerName
		{
			get
			{
				string result = _gstrMonitorCustomerName;
				return result;
			}
			set
			{
				_gstrMonitorCustomerName = value;
			}
		}
		public static string gstrMonitorLicenseDescription
		{
			get
			{
				var result = _gstrMonitorLicenseDescription;
				return result;
			}
			set
			{
				_gstrMonitorLicenseDescription = value;
			}
		}
		public static string gstrMonitorLicenseDisplayName
		{
			get
			{
				string result = _gstrMonitorLicenseDisplayName;
				return result;
			}
			set
			{
				_gstrMonitorLicenseDisplayName = value;
			}
		}
		public static string gstrMonitorLicenseType
		{
			get
			{
				var result = _gstrMonitorLicenseType;
				return result;
			}
			set
			{
				_gstrMonitorLicenseType = value;
			}
		}
		public static int gstrMonitorHostLimit
		{
			get
			{
				var result = _gstrMonitorHostLimit;
				return result;
			}
			set
			{
				_gstrMonitorHostLimit = value;
			}
		}

		/// <summary>
		/// Alias of _IsSchedule, and GetSQLTablesPrefixName reads it.
		/// </summary>
		public static bool IsSchedule
		{
			get
			{
				bool result = _IsSchedule;
				return result;
			}
			set
			{
				_IsSchedule = value;
			}
		}
		public static bool StopMerge
		{
			get
			{
				bool result = _stopMerge;
				return result;
			}
			set
			{
				_stopMerge = value;
			}
		}
		public static bool IsInputAlreadyGiven
		{
			get
			{
				bool result = _isInputAlreadyGiven;
				return result;
			}
			set
			{
				_isInputAlreadyGiven = value;
			}
		}
		/// <summary>
		/// Each read builds a new User object and returns the current principal's name, which can
		/// be an empty string. LoadExistingProfiles tests it with ISEmpty and falls back to
		/// Environment.UserDomainName plus Environment.UserName.
		/// </summary>
		private static string CurrentUserName
		{
			get
			{
				return new Microsoft.VisualBasic.ApplicationServices.User().Name;
			}
		}
		/// <summary>
		/// IsValidAccountName calls this on the rebuilt domain\account text, which is why the
		/// backslash is not among the rejected characters. A name containing any rejected character
		/// returns true.
		/// </summary>
		public static bool HasInvalidAccountNameChars(string strAccountName)
		{
			bool result = false;
			try
			{
				result = false;
				// The rejected characters are / \" [ ] : | < > + = ; , ? * @. A null name throws
				// and is logged, and the method returns false.
				if (strAccountName.IndexOfAny("/\"[]:|<>+=;,?*@".ToCharArray()) != -1)
				{
					result = true;
					return result;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "HasInvalidAccountNameChars");
				ProjectData.ClearProjectError();
			}
			return result;
		}
		/// <summary>
		/// Returns true only for a name in domain\account form. Outer spaces are trimmed first, so
		/// "  CORP\alice " passes.
		/// </summary>
		public static bool IsValidAccountName(string strAccountName)
		{
			bool result = default(bool);
			try
			{
				result = false;
				short num;
				string str;
				string left2;
				string strAccountName2 = Strings.Trim(strAccountName);
				num = (short) strAccountName2.IndexOf("\\");
				// The name must be non-empty, must contain a backslash that is not its first or
				// last character, and must have no space right next to that backslash.
				if (!(!string.IsNullOrEmpty(strAccountName2.ToString()) & num > 0 & num != strAccountName2.Length - 1))
				{
					return result;
				}
				// The text before the backslash is the domain part and the text after it is the
				// account part. For "CORP \alice" the domain part ends in a space, so the check
				// below returns false.
				left2 = strAccountName2.Substring(0, num);
				str = strAccountName2.Substring(num + 1);
				if (left2.EndsWith(Strings.Space(1)) | str.StartsWith(Strings.Space(1)))
				{
					return result;
				}
				str = Strings.Trim(left2) + "\\" + Strings.Trim(str);
				// The name must contain exactly one backslash, the account part must not be ".",
				// and the account must differ from the domain. For example "CORP\alice" passes,
				// while "CORP\CORP" and "CORP\." fail.
				if (str.IndexOf("\\") == str.LastIndexOf("\\") && Operators.CompareString(str.Substring(str.IndexOf("\\") + 1), ".", false) != 0 && !HasInvalidAccountNameChars(str))
				{
					// InStr is 1-based, so subtracting 1 gives the domain's length: for
					// "CORP\alice" InStr is 5 and the length is 4. The comparison is binary and
					// case-sensitive, so "CORP\corp" passes while "CORP\CORP" fails.
					int domainLength = Strings.InStr(1, str, "\\", CompareMethod.Binary) - 1;
					if (Operators.CompareString(Strings.Mid(str, 1, domainLength), Strings.Mid(str, Strings.InStrRev(str, "\\", -1, CompareMethod.Binary) + 1), false) != 0)
					{
						result = true;
						return result;
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "IsValidAccountNamer");
				result = false;
				ProjectData.ClearProjectError();
			}
			return result;
		}
		/// <summary>
		/// Sets the caller's ToolTip to a standard, non-balloon tip with an icon, a title and a
		/// light blue background, then shows msg over wnd. These settings stay on the caller's
		/// ToolTip after the method returns, so later uses of it inherit them.
		/// </summary>
		public static void ShowTip(ToolTip infotip, string msg, IWin32Window wnd, string title, ToolTipIcon icon)
		{
			try
			{
				var tip = infotip;
				tip.OwnerDraw = false;
				tip.ToolTipIcon = icon;
				tip.ToolTipTitle = title;
				tip.ShowAlways = false;
				tip.IsBalloon = false;
				tip.BackColor = Color.AliceBlue;
				tip.Show(msg, wnd);
				tip = null;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "ShowTip");
				ProjectData.ClearProjectError();
			}
		}
		public static int EvalRestrictioncount
		{
			get
			{
				var result = _EvalRestrictioncount;
				return result;
			}
			set
			{
				_EvalRestrictioncount = value;
			}
		}
		public static string ConfigurationFilePath
		{
			get
			{
				// The getter rebuilds this path from CommonAppDataPath on every read, so a value
				// assigned through the setter is overwritten at the next read.
				_configurationFilePath = Path.Combine(CommonAppDataPath, CONFIG_FILE);
				string result = _configurationFilePath;
				return result;
			}

			set
			{
				_configurationFilePath = value;
			}
		}
		public static string CommonAppDataPath
		{
			get
			{
				// The path is resolved once and cached. Assigning null or an empty string forces
				// the next read to resolve it again.
				if (string.IsNullOrEmpty(_commonAppDataPath))
				{
					_commonAppDataPath = RetrieveDataFromInstallState("ProgramData");
				}
				string result = _commonAppDataPath;
				return result;
			}

			set
			{
				_commonAppDataPath = value;
			}
		}
		public static string CommonUserDataPath
		{
			get
			{
				if (string.IsNullOrEmpty(_commonUserDataPath))
				{
					// CommonUserDataPath and CommonApplicationPath both resolve from the same
					// configuration lookup when empty.
					_commonUserDataPath = RetrieveDataFromConfiguration();
				}
				string result = _commonUserDataPath;
				return (result);
			}

			set
			{
				_commonUserDataPath = value;
			}
		}

		/// <summary>
		/// Resolves from the same configuration lookup as CommonUserDataPath, not from the program
		/// folder. ProgramFilePath is the helper that builds on Application.StartupPath.
		/// </summary>
		public static string CommonApplicationPath
		{
			get
			{
				if (string.IsNullOrEmpty(_commonApplicationPath))
				{
					_commonApplicationPath = RetrieveDataFromConfiguration();
				}
				string result = _commonApplicationPath;
				return result;
			}

			set
			{
				_commonApplicationPath = value;
			}
		}
		/// <summary>
		/// Builds a path inside the configured data folder. The file name is taken by reference but
		/// never changed.
		/// </summary>
		public static string CurrentPath(ref string AStr_FileName, bool IncludeBackSlash = true)
		{
			string result;
			if (IncludeBackSlash)
			{
				// A backslash is inserted only when the folder does not already end in one. For
				// example, "C:\Data" plus "x.lst" gives "C:\Data\x.lst". The configuration is read
				// twice, once for the path and once for the check.
				result = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(RetrieveDataFromConfiguration(), Interaction.IIf(!(Operators.CompareString(Strings.Right(RetrieveDataFromConfiguration(), 1), "\\", false) == 0), "\\", "")), AStr_FileName));
			}
			else
			{
				// Without the separator the name is appended as-is, so the caller must supply any
				// leading backslash.
				result = RetrieveDataFromConfiguration() + AStr_FileName;
			}
			return result;
		}
		/// <summary>
		/// Follows the same rule as CurrentPath, but starts from the executable's folder. For
		/// example, a startup path of C:\App with "x.dll" gives C:\App\x.dll.
		/// </summary>
		public static string ProgramFilePath(ref string AStr_FileName, bool IncludeBackSlash = true)
		{
			string result;
			if (IncludeBackSlash)
			{
				result = Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(Application.StartupPath, Interaction.IIf(!(Operators.CompareString(Strings.Right(Application.StartupPath, 1), "\\", false) == 0), "\\", "")), AStr_FileName));
			}
			else
			{
				result = Application.StartupPath + AStr_FileName;
			}
			return result;
		}
		/// <summary>
		/// For example, a DBNull field value with the default "n/a" gives "n/a", while a string
		/// field value is returned as it is.
		/// </summary>
		public static object Nvl(object AData, ref string AStr_Default)
		{
			object result;
			// Only DBNull is replaced. Null and other values pass through unchanged.
			if (Information.IsDBNull(RuntimeHelpers.GetObjectValue(AData)))
			{
				result = AStr_Default;
			}
			else
			{
				result = RuntimeHelpers.GetObjectValue(AData);
			}
			return (result);
		}
		/// <summary>
		/// Wraps the value in single quotes for use in SQL text. AddNodes builds its domain filter
		/// this way.
		/// </summary>
		public static string Quotes(object Data)
		{
			// Single quotes are doubled for SQL literals, so O'Brien becomes 'O''Brien'.
			string result = "'" + Strings.Replace(Conversions.ToString(Data), "'", "''", 1, -1, CompareMethod.Binary) + "'";
			return (result);
		}
		/// <summary>
		/// Takes the FromUniCode branch of ConvertString. The argument is passed by reference but
		/// not changed.
		/// </summary>
		public static string ToAscii(ref string strIn)
		{
			string result = ConvertString(strIn, mVariables.ConversionEnum.FromUniCode);
			return result;
		}
		/// <summary>
		/// Takes the ToUnicode branch of ConvertString. The argument is passed by reference but not
		/// changed.
		/// </summary>
		public static string ToUnicode(ref string strIn)
		{
			string result = ConvertString(strIn, mVariables.ConversionEnum.ToUnicode);
			return result;
		}
		/// <summary>
		/// Shows the shell's folder picker, owned by hWindow, and returns the chosen folder path as
		/// a string boxed in an object. When nothing is chosen the result is an empty string.
		/// </summary>
		public static object ActivateDlg(ref int hWindow)
		{
			string text = "";
			BrowseInfo lpbi = default(BrowseInfo);
			lpbi.hWndOwner = hWindow;
			// Flag 1 is BIF_RETURNONLYFSDIRS, which lets the dialog return only file-system
			// folders.
			lpbi.ulFlags = 1;
			int pidList = SHBrowseForFolder(ref lpbi);
			if (pidList != 0)
			{
				// 260 characters is MAX_PATH, the buffer size SHGetPathFromIDList expects.
				text = new string('\0', 260);
				SHGetPathFromIDList(pidList, ref text);
				// The PIDL comes from the shell allocator and must be released with CoTaskMemFree
				// once the path has been read.
				CoTaskMemFree(pidList);
				short num = (short) Strings.InStr(text, "\0", CompareMethod.Binary);
				if (num != 0)
				{
					// The text is cut at the first null. A cancelled dialog returns an empty
					// string.
					text = Strings.Left(text, (int) num - 1);
				}
			}
			object result = text;
			return result;
		}
		/// <summary>
		/// Deletes rows from a table in the store that OpenConnection opens for Astr_DbName. It
		/// returns true when Execute completes.
		/// </summary>
		public static bool Zap(string Astr_TableName, string Astr_DbName, string astrCondition = "")
		{
			ProjectData.ClearProjectError();
			object connection;
			bool result;
			try
			{
				connection = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Connection", ""));
				// Errors are caught silently and give false, and a connection that was opened may
				// be left open in that case.
				OpenConnection(ref connection, Astr_DbName);
				// The statement is "Delete from " plus the table name, followed by " Where " and
				// astrCondition only when the condition is non-empty. For example, table
				// tblServers with condition "ID=3" gives "Delete from tblServers Where ID=3". Both
				// parts are inserted as given, so the caller supplies ready-made SQL text.
				NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(connection), null, "Execute", new object[]
				{
					Operators.ConcatenateObject("Delete from " + Astr_TableName, Interaction.IIf(Strings.Len(astrCondition) > 0, " Where " + astrCondition, "")),
					Missing.Value,
					128
				}, null, null, null, true);
				CloseConnection(ref connection);
				result = true;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				ProjectData.ClearProjectError();
			}
			return result;
		}
		/// <summary>
		/// A fill string longer than one character still gives exactly the width, because the final
		/// Left cuts the result. For example, "ab" with width 5 and fill "xy" loops four times to
		/// "abxyxyxyxy" and returns "abxyx".
		/// </summary>
		public static string Pad(object aInfo, short aiResultWidth, string astrAddCharacter = " ")
		{
			short num;
			var text = Conversions.ToString(aInfo);
			short num2 = (short) Strings.Len(text);
			short startLength = num2;
			short num3 = aiResultWidth;
			// The loop runs from the current length up to the width, appending the fill character
			// each time, and the result is then cut to exactly the width. Example: "ab" with width
			// 5 gives "ab   ". A longer input is truncated.
			for (num = startLength; num <= num3; num += 1)
			{
				text += astrAddCharacter;
			}
			string result = Strings.Left(text, (int) aiResultWidth);
			return result;
		}
		/// <summary>
		/// Configures and opens a late-bound ADO recordset. The lock type, cursor type, cursor
		/// location and ActiveConnection are set before Open, because ADO reads them when the
		/// recordset opens and treats them as read-only while it is open. A recordset passed in
		/// must therefore be closed. On any error the method logs and returns false.
		/// </summary>
		public static bool OpenRecordSet(ref object aObjRs, string AStr_Query, object aObjCn, CursorTypeEnum AE_CursorType = CursorTypeEnum.adOpenDynamic, LockTypeEnum AE_LockType = LockTypeEnum.adLockPessimistic, CursorLocationEnum AE_CursorLocation = CursorLocationEnum.adUseClient)
		{
			ProjectData.ClearProjectError();
			bool result;
			try
			{
				result = true;
				if (aObjRs == null)
				{
					// A recordset is created only when the caller passed none. An existing one is
					// reused with the new cursor settings.
					aObjRs = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Recordset", ""));
				}
				if (aObjRs != null)
				{
					object objectValue = RuntimeHelpers.GetObjectValue(aObjRs);
					NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(objectValue), (System.Type) null, "LockType", new object[]
					{
						AE_LockType
					}, null, null);
					NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(objectValue), (System.Type) null, "CursorType", new object[]
					{
						AE_CursorType
					}, null, null);
					NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(objectValue), (System.Type) null, "CursorLocation", new object[]
					{
						AE_CursorLocation
					}, null, null);
					NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(objectValue), (System.Type) null, "ActiveConnection", new object[]
					{
						RuntimeHelpers.GetObjectValue(aObjCn)
					}, null, null);
					object[] openArguments = new object[]
					{
						AStr_Query
					};
					var recordset = RuntimeHelpers.GetObjectValue(objectValue);
					var methodName = "Open";
					var copyBack = new bool[1];
					copyBack[0] = true;
					NewLateBinding.LateCall(recordset, null, methodName, openArguments, null, null, copyBack, true);
					if (copyBack[0])
					{
						// The query argument is copied back only because it was passed by
						// reference to the late-bound Open.
						AStr_Query = (string) Conversions.ChangeType(RuntimeHelpers.GetObjectValue(openArguments[0]), typeof(string));
					}
					objectValue = null;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "OpenRecordset");
				ProjectData.ClearProjectError();
			}
			return result;
		}
		/// <summary>
		/// Returns the zero-based index of the first column whose bracketed header equals
		/// strFieldName. A grid with no columns gives an upper bound of -1, so the loop never runs
		/// and the result is -1.
		/// </summary>
		public static short IsFieldPresentInGrid(ref object objGrid, string strFieldName)
		{
			short result;
			short num = -1;
			int firstIndex = 0;
			short num2 = Conversions.ToShort(Operators.SubtractObject(NewLateBinding.LateGet(objGrid, null, "ColumnCount", new object[0], null, null, null), 1));
			// Column headers are compared in brackets, so strFieldName must include them, for
			// example "[Host Name]". The result is -1 when no column matches.
			for (var columnIndex = (short) firstIndex; columnIndex <= num2; columnIndex += 1)
			{
				if ((Operators.ConditionalCompareObjectEqual(Operators.ConcatenateObject(Operators.ConcatenateObject("[", NewLateBinding.LateGet(NewLateBinding.LateGet(objGrid, null, "Columns", new object[]
				{
					columnIndex
				}, null, null, null), null, "HeaderText", new object[0], null, null, null)), "]"), strFieldName, false)))
				{
					num = columnIndex;
					break;
				}
			}
			result = num;
			return result;
		}
		/// <summary>
		/// Searches the Items of a late-bound list control for strItem. An empty list returns false
		/// without comparing anything. A null item in the list throws on ToString.
		/// </summary>
		public static bool IsItemPresentInList(ref object SourceControl, string strItem, [Optional][DefaultParameterValue(null)] ref object varIndex)
		{
			bool result = true;
			int firstIndex = 0;
			short num = Conversions.ToShort(Operators.SubtractObject(NewLateBinding.LateGet(NewLateBinding.LateGet(SourceControl, null, "Items", new object[0], null, null, null), null, "Count", new object[0], null, null, null), 1));
			for (var itemIndex = (short) firstIndex; itemIndex <= num; itemIndex += 1)
			{
				object[] itemArguments = new object[]
				{
					itemIndex
				};
				var sourceControl = RuntimeHelpers.GetObjectValue(SourceControl);
				var memberName = "Items";
				var copyBack = new bool[1];
				copyBack[0] = true;
				object item = NewLateBinding.LateGet(sourceControl, null, memberName, itemArguments, null, null, copyBack);
				if (copyBack[0])
				{
					itemIndex = (short) Conversions.ChangeType(RuntimeHelpers.GetObjectValue(itemArguments[0]), typeof(short));
				}
				// List items are compared case-insensitively.
				if (Operators.CompareString(Strings.UCase(item.ToString()), Strings.UCase(strItem), false) == 0)
				{
					// The index is written back only when the caller passed a non-null holder for
					// it.
					if (!Information.IsNothing(RuntimeHelpers.GetObjectValue(varIndex)))
					{
						varIndex = itemIndex;
					}
					return result;
				}
			}
			result = false;
			return result;
		}
		/// <summary>
		/// Returns true only for one of thirteen fixed report names. They are compared
		/// case-sensitively and without trimming, so " Memory" returns false. These are the names
		/// that GetSQLTablesPrefixName maps to tables, except "Enumerator", which only that mapper
		/// knows.
		/// </summary>
		public static bool IsDomainResourceName(string strResourceName)
		{
			bool result = false;
			if (!ISEmpty(Strings.Trim(strResourceName)))
			{
				if ((Operators.CompareString(strResourceName, "Domains", false) == 0 | Operators.CompareString(strResourceName, "Memory", false) == 0) | Operators.CompareString(strResourceName, "NetworkConfigurations", false) == 0 | Operators.CompareString(strResourceName, "EnvironmentInfos", false) == 0 | Operators.CompareString(strResourceName, "CurrentStatus", false) == 0 | Operators.CompareString(strResourceName, "DVDDrive", false) == 0 | Operators.CompareString(strResourceName, "IntegrationServices", false) == 0 | Operators.CompareString(strResourceName, "HardDisk", false) == 0 | Operators.CompareString(strResourceName, "Networking", false) == 0 | Operators.CompareString(strResourceName, "Summary", false) == 0 | Operators.CompareString(strResourceName, "Processor", false) == 0 | Operators.CompareString(strResourceName, "Replication", false) == 0 | Operators.CompareString(strResourceName, "Snapshots", false) == 0)
				{
					result = true;
				}
				else
				{
					result = false;
				}
			}
			return result;
		}
		/// <summary>
		/// Appends strDomainName to the array in varAppEvaluationDomainList and stores the new
		/// element count as the global evaluation domain count. A blank name changes nothing. A
		/// name that is already present is appended again, so duplicates raise the count.
		/// </summary>
		public static bool UpdateAppEvalDomainList(ref object varAppEvaluationDomainList, string strDomainName)
		{
			bool result = default(bool);
			if (!ISEmpty(Strings.Trim(strDomainName)))
			{
				short num;
				if (Information.IsNothing(RuntimeHelpers.GetObjectValue(varAppEvaluationDomainList)))
				{
					num = 0;
					// A null list becomes a one-element array holding the name, so the count set
					// below is 1.
					varAppEvaluationDomainList = new object[(int) (num + 1)];
					NewLateBinding.LateIndexSet(RuntimeHelpers.GetObjectValue(varAppEvaluationDomainList), new object[]
					{
						num,
						strDomainName
					}, null);
				}
				else
				{
					num = (short) Information.UBound((Array) varAppEvaluationDomainList, 1);
					// The array grows by one element each time: an array with UBound 2 becomes
					// UBound 3, and the name goes at index 3. The stored count is always UBound+1.
					varAppEvaluationDomainList = Utils.CopyArray((Array) varAppEvaluationDomainList, new object[(int) (num + 1 + 1)]);
					NewLateBinding.LateIndexSet(RuntimeHelpers.GetObjectValue(varAppEvaluationDomainList), new object[]
					{
						(int) (num + 1),
						strDomainName
					}, null);
				}
				if (!Information.IsNothing(RuntimeHelpers.GetObjectValue(varAppEvaluationDomainList)))
				{
					SetAppEvalDomainCount((short) (Information.UBound((Array) varAppEvaluationDomainList, 1) + 1));
				}
			}
			return result;
		}
		public static bool SetAppEvalDomainCount(short iDomainCount)
		{
			bool result;
			// A count of zero or less is rejected and leaves the global count unchanged.
			if (iDomainCount > 0)
			{
				mVariables.giAppEvaluationDomainCount = iDomainCount;
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}
		public static bool IsValidHostSelection(ref TreeNode objTreeNode)
		{
			bool result = default(bool);
			string strDomainName = "";
			if (objTreeNode != null)
			{
				// On a "computers" node the node itself names the domain. On a "greencomputer"
				// node the domain comes from its parent. Any other node selects nothing and yields
				// false.
				if (Operators.CompareString(objTreeNode.ImageKey, "computers", false) == 0)
				{
					strDomainName = objTreeNode.Text;
				}
				else if (Operators.CompareString(objTreeNode.ImageKey, "greencomputer", false) == 0 && objTreeNode.Parent != null)
				{
					strDomainName = objTreeNode.Parent.Text;
				}
			}
			if (!ISEmpty(strDomainName))
			{
				// The domain is checked against mVariables.gvarAppEvaluationDomainList, which is
				// passed by reference.
				result = LookupEvaluationDomainList(strDomainName, ref mVariables.gvarAppEvaluationDomainList);
			}
			return result;
		}
		/// <summary>
		/// A name made only of spaces returns false without a lookup. Otherwise the result comes
		/// from the same global domain list that IsValidHostSelection checks.
		/// </summary>
		public static bool IsValidComboHostSelection(ref string strDomainName)
		{
			bool result = default(bool);
			if (!ISEmpty(strDomainName))
			{
				result = LookupEvaluationDomainList(strDomainName, ref mVariables.gvarAppEvaluationDomainList);
			}
			return result;
		}
		/// <summary>
		/// For example, "   " and "" both return true, and " a " returns false.
		/// </summary>
		public static bool ISEmpty(string strName)
		{
			bool result;
			// Null is treated as empty, because the VB Trim returns an empty string for null.
			if (Operators.CompareString(Strings.Trim(strName), "", false) == 0)
			{
				result = true;
			}
			else
			{
				result = false;
			}
			return result;
		}
		/// <summary>
		/// Converts text according to the requested kind. The upper- and lower-case branches follow
		/// the current culture's rules.
		/// </summary>
		private static string ConvertString(string text, mVariables.ConversionEnum conversion)
		{
			string result;
			if (conversion == mVariables.ConversionEnum.TOLowerCase)
			{
				result = text.ToLower();
			}
			else if (conversion == mVariables.ConversionEnum.ToUpperCase)
			{
				result = text.ToUpper();
			}
			else
			{
				byte[] array;
				if (conversion == mVariables.ConversionEnum.ToUnicode)
				{
					var bytes = Encoding.Unicode.GetBytes(text);
					// The UTF-16 bytes are converted as if they were in the system ANSI code page,
					// then decoded as UTF-16.
					array = Encoding.Convert(Encoding.Default, Encoding.Unicode, bytes);
					result = Encoding.Unicode.GetString(array);
				}
				else if (conversion == mVariables.ConversionEnum.FromUniCode)
				{
					// This reinterprets Windows-1252 bytes as UTF-16. Each pair of bytes becomes
					// one character, so an odd byte count loses its last byte.
					array = Encoding.GetEncoding(1252).GetBytes(text);
					result = Encoding.Unicode.GetString(array);
				}
				else
				{
					// Any conversion kind not handled above returns null.
					result = null;
				}
			}
			return result;
		}

		/// <summary>
		/// Escapes a value for a single-quoted WQL string literal: O'Neil becomes O\'Neil and a\b
		/// becomes a\\b. The three WQL queries in this file pass their values through it.
		/// </summary>
		private static string EscapeWqlString(string value)
		{
			if (value == null)
			{
				return value;
			}
			// Backslashes are doubled before quotes are escaped. In the other order, the backslash
			// that was added in front of each quote would be doubled again.
			return value.Replace("\\", "\\\\").Replace("'", "\\'");
		}

		/// <summary>
		/// Looks up propertyName in the installer state saved beside the executable and returns its
		/// value, or a default folder under CommonApplicationData. CommonAppDataPath calls it with
		/// "ProgramData" and caches the answer.
		/// </summary>
		public static string RetrieveDataFromInstallState(string propertyName)
		{
			string result;
			string textInternal = string.Empty;
			try
			{
				result = string.Empty;
				// This default is returned whenever the install-state file is missing, unreadable,
				// or lacks the property. The string set in result is only a message and is never
				// returned.
				textInternal = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\\Pelvera Virtualization Management Suite");
				// The file sits in Application.StartupPath and is read with SoapFormatter as a
				// Hashtable.
				string path = Path.Combine(Application.StartupPath, "HyperVManagementSuiteInstaller.InstallState");
				if (File.Exists(path))
				{
					FileStream fileStream = null;
					SoapFormatter soapFormatter = null;
					Hashtable hashtable = null;
					bool flag = false;
					try
					{
						// FileShare.None means a concurrent reader of the same file makes this
						// open fail, which leads to the default path.
						fileStream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.None);
						soapFormatter = new SoapFormatter();
						hashtable = (Hashtable)soapFormatter.Deserialize(fileStream);
						if (hashtable != null && hashtable.ContainsKey("_reserved_nestedSavedStates"))
						{
							// Installer state is stored as nested dictionaries under
							// "_reserved_nestedSavedStates". The first nested dictionary that
							// contains the property wins.
							var nestedSavedStates = (IDictionary[])hashtable["_reserved_nestedSavedStates"];
							if (nestedSavedStates != null)
							{
								foreach (var dictionary in nestedSavedStates)
								{
									if (dictionary.Contains(propertyName))
									{
										// The value is converted with ToString, so a property
										// stored as null throws, and the default folder is used
										// instead.
										textInternal = dictionary[propertyName].ToString();
										flag = true;
										break;
									}
								}
							}
						}
						if (!flag)
						{
							result = string.Format("The INSTALLSTATE file '{0}' does not contain '{1}' information.", (object)path, (object)propertyName);
						}
					}
					catch (Exception exc)
					{
						ProjectData.SetProjectError(exc);
						Exception exc2 = exc;
						result = exc2.Message;
						textInternal = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\\Pelvera Virtualization Management Suite");
						ProjectData.ClearProjectError();
					}
					finally
					{
						if (fileStream != null)
						{
							fileStream.Flush();
							fileStream.Close();
							fileStream = null;
						}
						soapFormatter = null;
						hashtable = null;
					}
				}
				else
				{
					result = string.Format("The INSTALLSTATE file '{0}' is not found in the installation folder.", (object)path);
					textInternal = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\\Pelvera Virtualization Management Suite");
				}
			}
			catch (Exception exc3)
			{
				ProjectData.SetProjectError(exc3);
				Exception exc4 = exc3;
				result = exc4.Message;
				textInternal = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Pelvera\\Pelvera Virtualization Management Suite");
				ProjectData.ClearProjectError();
			}
			// Only textInternal is returned: either the value that was found or the default
			// folder.
			return textInternal;
		}

		/// <summary>
		/// Builds a report's SQL table name from the database prefix that ADConnectionManager
		/// supplies, then TimeStamp, then the report's table. With prefix P, timestamp T1 and
		/// report "Memory", the result is "PT1VMMemConfig". The value is returned as an object.
		/// </summary>
		public static object GetSQLTablesPrefixName(string ReportName, string TimeStamp)
		{
			object result;
			var empty = string.Empty;
			var sourceTable = string.Empty;
			try
			{
				if (ADConnectionManager.BackEndDatabase == 1)
				{
					string text = ReportName;
					switch (text)
					{
						case "NetworkConfigurations":
							sourceTable = "VMNetConfig";
							break;
						case "Memory":
							sourceTable = "VMMemConfig";
							break;
						case "CurrentStatus":
							sourceTable = "VMCurrentStatus";
							break;
						case "IntegrationServices":
							sourceTable = "VMIntegerationServicesInfo";
							break;
						case "HardDisk":
							sourceTable = "VMHardDiskInfo";
							break;
						case "Snapshots":
							sourceTable = "VMSnapshotsInfo";
							break;
						case "Networking":
							sourceTable = "VMNetworkingStatus";
							break;
						case "Replication":
							sourceTable = "VMReplicationInfo";
							break;
						case "Summary":
							sourceTable = "VMSummaryInfo";
							break;
						case "Processor":
							sourceTable = "VMProcessorInfo";
							break;
						default:
							// The default branch holds the remaining names in a second switch.
							// Together the two switches act as one lookup from report name to
							// table name.
							switch (text)
							{
								case "EnvironmentInfos":
									sourceTable = "SystemEnvironInfo";
									break;
								case "DVDDrive":
									sourceTable = "VMDVDDriveInfo";
									break;
								case "Domains":
									sourceTable = DOM_DB;
									break;
								case "Enumerator":
									sourceTable = ENUMERATOR_DB;
									break;
								default:
									sourceTable = "";
									break;
							}
							break;
					}
					// Scheduled runs always read the "Info" table, whatever the report name is.
					if (IsSchedule)
					{
						sourceTable = "Info";
					}
					// The table name is the database prefix, then the timestamp, then the report
					// table. Unknown report names contribute an empty suffix. With any other back
					// end the result is an empty string.
					empty = ADConnectionManager.GetSQLTablesName() + TimeStamp + Interaction.IIf(ADConnectionManager.BackEndDatabase == 1, sourceTable, "");
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "GetReportsSQLTablesPrefixName");
				ProjectData.ClearProjectError();
			}
			result = empty;
			return result;
		}
		/// <summary>
		/// In Hyper-V's WMI classes, the Name of an Msvm_ComputerSystem is the machine's GUID and
		/// its ElementName is the display name, so this maps a display name to a GUID.
		/// GetVirtualMachineNameFromGUID below does the reverse.
		/// </summary>
		public static string VirtualMachineGUID(string strVMName, ManagementScope msc)
		{
			string result = string.Empty;
			ManagementObjectCollection managementObjectCollection = default(ManagementObjectCollection);
			ManagementObjectCollection.ManagementObjectEnumerator managementObjectCollectionEnumerator = default(ManagementObjectCollection.ManagementObjectEnumerator);
			try
			{
				var query = new ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" + EscapeWqlString(strVMName) + "'");
				var managementObjectSearcher = new ManagementObjectSearcher(msc, query);
				managementObjectCollection = managementObjectSearcher.Get();
				try
				{
					managementObjectCollectionEnumerator = managementObjectCollection.GetEnumerator();
					while (managementObjectCollectionEnumerator.MoveNext())
					{
						// If several VMs share the name, the last one enumerated wins. No match
						// returns an empty string.
						var managementObject = (ManagementObject)managementObjectCollectionEnumerator.Current;
						result = managementObject.GetPropertyValue("Name").ToString();
					}
				}
				finally
				{
					if (managementObjectCollectionEnumerator != null)
					{
						managementObjectCollectionEnumerator.Dispose();
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "VirtualMachineGUID");
				ProjectData.ClearProjectError();
			}
			return result;
		}

		/// <summary>
		/// Looks up the display name for a GUID in the given scope. No match returns an empty
		/// string, and so does a WMI error, which is logged. When several objects match, the last
		/// one wins.
		/// </summary>
		public static string GetVirtualMachineNameFromGUID(string GUID, ManagementScope msc)
		{
			string result = string.Empty;
			ManagementObjectCollection managementObjectCollection = default(ManagementObjectCollection);
			ManagementObjectCollection.ManagementObjectEnumerator managementObjectCollectionEnumerator = default(ManagementObjectCollection.ManagementObjectEnumerator);
			try
			{
				var query = new ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where Name='" + EscapeWqlString(GUID) + "'");
				var managementObjectSearcher = new ManagementObjectSearcher(msc, query);
				managementObjectCollection = managementObjectSearcher.Get();
				try
				{
					managementObjectCollectionEnumerator = managementObjectCollection.GetEnumerator();
					while (managementObjectCollectionEnumerator.MoveNext())
					{
						var managementObject = (ManagementObject)managementObjectCollectionEnumerator.Current;
						result = managementObject.GetPropertyValue("ElementName").ToString();
					}
				}
				finally
				{
					if (managementObjectCollectionEnumerator != null)
					{
						managementObjectCollectionEnumerator.Dispose();
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "GetVirtualMachineNameFromGUID");
				ProjectData.ClearProjectError();
			}
			return result;
		}

		/// <summary>
		/// Connects to the host's Hyper-V WMI namespace and returns the display names of its guest
		/// machines. Any failure, including a failed Connect, is logged with the computer name, and
		/// the list gathered so far is returned, usually empty.
		/// </summary>
		public static List<string> GetVMList(string strComp, string strUser, string strPwd, bool IsLocalCred = false)
		{
			List<string> result = new List<string>();
			ManagementClass managementClass;
			ManagementScope managementScope = null;
			ManagementObjectCollection managementObjectCollection;
			ManagementObjectCollection.ManagementObjectEnumerator managementObjectCollectionEnumerator = null;

			ManagementPath oPath = null;

			try
			{
				var objConn = new ConnectionOptions();
				objConn.Username = strUser;
				objConn.Password = strPwd;

				// On the local machine, or when local credentials are requested, the scope carries
				// no ConnectionOptions. WMI does not accept explicit credentials for local
				// connections, so the current identity is used.
				if (Operators.CompareString(strComp, Environment.MachineName, false) == 0 | IsLocalCred)
				{
					// The version is read over root\cimv2 with the supplied credentials, even on
					// this branch.
					var strWindows = GetWindowsVersion(strComp, strUser, strPwd);
					// A version string starting with 6.0 or 6.1 selects the older
					// root\virtualization namespace. Every other version, including an empty
					// string from a failed lookup, selects root\virtualization\v2.
					if (strWindows.StartsWith("6.0") || strWindows.StartsWith("6.1"))
						managementScope = new ManagementScope("\\\\" + strComp + "\\root\\virtualization");
					else
						managementScope = new ManagementScope("\\\\" + strComp + "\\root\\virtualization\\v2");
				}
				else
				{
					var strWindows = GetWindowsVersion(strComp, strUser, strPwd);
					if (strWindows.StartsWith("6.0") || strWindows.StartsWith("6.1"))
						oPath = new ManagementPath("\\\\" + strComp + "\\root\\virtualization");
					else
						oPath = new ManagementPath("\\\\" + strComp + "\\root\\virtualization\\v2");
					// Remote hosts receive the user name and password through ConnectionOptions.
					managementScope = new ManagementScope(oPath, objConn);
				}
				managementScope.Connect();
				managementClass = new ManagementClass("Msvm_ComputerSystem");
				managementClass.Scope = managementScope;
				managementObjectCollection = managementClass.GetInstances();
				// Reading Count runs the first query. When it is 0, no enumeration happens and the
				// list stays empty.
				if (managementObjectCollection.Count != 0)
				{
					try
					{
						// GetInstances is called a second time here, so the loop walks a fresh
						// enumeration rather than the collection whose Count was just read.
						managementObjectCollectionEnumerator = managementClass.GetInstances().GetEnumerator();
						while (managementObjectCollectionEnumerator.MoveNext())
						{
							var managementObject = (ManagementObject)managementObjectCollectionEnumerator.Current;
							// The host itself is listed in Msvm_ComputerSystem with the caption
							// "Hosting Computer System". It is skipped so that only guest names
							// are returned.
							if (Conversions.ToBoolean(Operators.NotObject(Operators.CompareObjectEqual(managementObject["Caption"], "Hosting Computer System", false))))
							{
								result.Add(managementObject["ElementName"].ToString());
							}
						}
					}
					finally
					{
						if (managementObjectCollectionEnumerator != null)
						{
							managementObjectCollectionEnumerator.Dispose();
						}
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				Exception exc2 = exc;
				WriteToLog(Information.Err().Number, strComp + Strings.Space(3) + exc2.Message, "MGlob", "GetVMList");
				ProjectData.ClearProjectError();
			}
			return result;
		}

		/// <summary>
		/// Tests whether a connection to the master catalog on strServerName opens. SQL
		/// authentication is used when iAuthMode is 1 and integrated Windows security when it is 0,
		/// and any other mode leaves the string unset, so the open fails. DatabaseName does not
		/// enter the connection string. A failure is logged and also shown in a message box before
		/// false is returned.
		/// </summary>
		public static bool CheckSQLExistence(string strServerName, string DatabaseName, int iAuthMode = 0, string strUserName = null, string strPassword = null)
		{
			bool result;
			var num = 0;
			object obj = null;
			var empty = String.Empty;
			var strConnection = String.Empty;
			bool check = false;
			try
			{
				obj = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Connection", ""));
				if (iAuthMode == 1)
					NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(obj), null, "ConnectionString", new object[]
					{
						"Provider=sqloledb;Data Source=" + strServerName + ";Initial Catalog=Master;User ID=" + strUserName + ";Password=" + strPassword
					}, null, null);
				else if (iAuthMode == 0)
					NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(obj), null, "ConnectionString", new object[]
					{
						"Provider=sqloledb;Data Source=" + strServerName + ";Initial Catalog=Master;Integrated Security=SSPI"
					}, null, null);
				// open takes no arguments, so the connection uses the ConnectionString set just
				// above.
				NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(obj), null, "open", new object[0], null, null, null, true);
				check = true;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				num = Information.Err().Number;
				string description = Information.Err().Description;
				check = false;
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "CheckSQLExistence");
				MessageBox.Show("Error occured while opening connection \r\n" + Conversions.ToString(num) + "\r\n" + description, "PelveraVirtualizationManagementSuite", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				ProjectData.ClearProjectError();
			}
			result = check;
			return result;
		}
		/// <summary>
		/// On success the caller owns the open SqlConnection in objConnectionObject and closes it,
		/// for example with CloseSQLConnection. Any object already in that reference is replaced
		/// without being closed. The catalog defaults to master.
		/// </summary>
		public static bool OpenSQLConnection(ref SqlConnection objConnectionObject, string strDatabaseName = "Master")
		{
			bool result;
			bool check = false;
			var empty = String.Empty;
			try
			{
				try
				{
					// No connection is made unless the back end is SQL, and then the method
					// returns false. An auth mode other than 0 or 1 gives an empty connection
					// string, which throws and is logged.
					if (ADConnectionManager.BackEndDatabase == 1)
					{
						if (ADConnectionManager.CurrentAuthMode == 1)
						{
							empty = "Data Source=" + ADConnectionManager.SQLServerName + ";Initial Catalog=" + strDatabaseName + ";User ID=" + ADConnectionManager.SQLServerUserName + ";Password=" + ADConnectionManager.SQLServerUserPassword;
						}
						else if (ADConnectionManager.CurrentAuthMode == 0)
						{
							empty = "Data Source=" + ADConnectionManager.SQLServerName + ";Initial Catalog=" + strDatabaseName + ";Integrated Security=SSPI";
						}
						// This SqlClient string has no Provider keyword, which SqlConnection would
						// not accept, unlike the ADO strings in this file that name sqloledb.
						objConnectionObject = new SqlConnection(empty);
						objConnectionObject.Open();
						check = true;
					}
				}
				catch (Exception exc)
				{
					ProjectData.SetProjectError(exc);
					WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "OpenSQLConnection");
					check = false;
					ProjectData.ClearProjectError();
				}
			}
			finally
			{
			}
			result = check;
			return result;
		}
		public static bool CloseSQLConnection(ref SqlConnection objConnectionObject, bool SetNothing = false)
		{
			bool result;
			bool check = false;
			try
			{
				if (objConnectionObject != null)
				{
					// Only an open connection is closed and counted as success. SetNothing clears
					// the caller's reference even after an error.
					if (objConnectionObject.State == ConnectionState.Open)
					{
						objConnectionObject.Close();
						check = true;
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "CloseSQLConnection");
				check = false;
				ProjectData.ClearProjectError();
			}
			finally
			{
				if (SetNothing)
				{
					objConnectionObject = null;
				}
			}
			result = check;
			return result;
		}
		/// <summary>
		/// The SQL back-end form of Zap. The delete statement is built the same way but runs
		/// through OpenDBConnectionEx, so with any other back end nothing runs and the result is
		/// false. CloseDBConnectionEx is called whether or not the open succeeded.
		/// </summary>
		public static bool ZapSQLTable(string Astr_TableName, string Astr_DbName, string astrCondition = "")
		{
			var SQLQuery = string.Empty;
			bool check = false;
			object obj = null;
			SQLQuery = string.Empty;
			try
			{
				if (OpenDBConnectionEx(ref obj, Astr_DbName))
				{
					NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(obj), null, "Execute", new object[]
					{
						Operators.ConcatenateObject("Delete from " + Astr_TableName, Interaction.IIf(Strings.Len(astrCondition) > 0, " Where " + astrCondition, "")),
						Missing.Value,
						adExecuteNoRecords
					}, null, null, null, true);
					check = true;
				}
				CloseDBConnectionEx(ref obj);
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "ZapSQLTable");
				ProjectData.ClearProjectError();
			}
			return check;
		}
		/// <summary>
		/// Opens a late-bound ADO connection to catalog strDestDBId on the configured SQL Server
		/// through the sqloledb provider. Auth mode 1 puts the stored user name and password into
		/// the connection string, and mode 0 uses integrated Windows security. With any other mode
		/// no string is set, so open throws, the error is logged, and false is returned while
		/// objCnSrc still holds the unopened connection object.
		/// </summary>
		public static bool OpenDBConnectionEx(ref object objCnSrc, string strDestDBId)
		{
			bool result;
			int errorNumber;
			var sqlQuery = string.Empty;
			var strProvider = string.Empty;
			var strConnection = string.Empty;
			result = false;
			// The incoming connection reference is discarded first, so the caller's previous
			// object is not closed here.
			objCnSrc = null;
			string errorDescription;
			try
			{
				// With any back end other than SQL this returns false and objCnSrc stays null.
				if (ADConnectionManager.BackEndDatabase == 1)
				{
					objCnSrc = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Connection", ""));
					if (ADConnectionManager.CurrentAuthMode == 1)
					{
						NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(objCnSrc), null, "ConnectionString", new object[]
						{
							"Provider=sqloledb;Data Source=" + ADConnectionManager.SQLServerName + ";Initial Catalog=" + strDestDBId + ";User ID=" + ADConnectionManager.SQLServerUserName + ";Password=" + ADConnectionManager.SQLServerUserPassword
						}, null, null);
					}
					else if (ADConnectionManager.CurrentAuthMode == 0)
					{
						NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(objCnSrc), null, "ConnectionString", new object[]
						{
							"Provider=sqloledb;Data Source=" + ADConnectionManager.SQLServerName + ";Initial Catalog=" + strDestDBId + ";Integrated Security=SSPI"
						}, null, null);
					}
					NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(objCnSrc), null, "open", new object[0], null, null, null, true);
					result = true;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				errorNumber = Information.Err().Number;
				errorDescription = Information.Err().Description;
				result = false;
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "OpenDBConnectionEx");
				ProjectData.ClearProjectError();
			}
			return result;
		}
		/// <summary>
		/// Opens objRsSrc on the given connection with a keyset cursor and optimistic locking. With
		/// a back end other than SQL it returns false and leaves the recordset untouched. A
		/// recordset is created when none is passed, and an open one is closed and reused.
		/// </summary>
		public static bool OpenRecordsetEx(ref object objCnSrc, ref object objRsSrc, string strQuery)
		{
			bool result = false;
			try
			{
				if (ADConnectionManager.BackEndDatabase == 1)
				{
					if (objRsSrc == null)
					{
						objRsSrc = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Recordset", ""));
					}
					// State 1 is adStateOpen. The recordset must be closed before it can be
					// reopened with a new query.
					if (Operators.ConditionalCompareObjectEqual(NewLateBinding.LateGet(objRsSrc, null, "state", new object[0], null, null, null), 1, false))
					{
						NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(objRsSrc), null, "Close", new object[0], null, null, null, true);
					}
					Information.Err().Clear();
					object[] openArguments = new object[]
					{
						strQuery,
						RuntimeHelpers.GetObjectValue(objCnSrc),
						CursorTypeEnum.adOpenKeyset,
						LockTypeEnum.adLockOptimistic
					};
					var recordset = RuntimeHelpers.GetObjectValue(objRsSrc);
					var methodName = "open";
					// Only the query and connection arguments are marked for copy-back. The cursor
					// and lock values are passed by value.
					var copyBack = new bool[4];
					copyBack[0] = true;
					copyBack[1] = true;
					NewLateBinding.LateCall(recordset, null, methodName, openArguments, null, null, copyBack, true);
					if (copyBack[0])
					{
						strQuery = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(openArguments[0]), typeof(string));
					}
					if (copyBack[1])
					{
						objCnSrc = RuntimeHelpers.GetObjectValue(openArguments[1]);
					}
					result = true;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				// -2147217900 (0x80040E14) is the generic command-text error. It is not logged, so
				// callers can probe queries that may fail.
				if (Information.Err().Number != -2147217900)
					WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "OpenRecordsetEx");

				ProjectData.ClearProjectError();
			}
			return (result);
		}
		/// <summary>
		/// Works like OpenRecordsetEx, but also sets a cursor location on a recordset it creates.
		/// Unlike OpenRecordsetEx, it logs every error, including the command-text error that
		/// OpenRecordsetEx leaves out of the log.
		/// </summary>
		public static bool OpenRecordsetExWithLocation(ref object objCnSrc, ref object objRsSrc, string strQuery, CursorLocationEnum Location)
		{
			var result = false;
			try
			{
				if (ADConnectionManager.BackEndDatabase == 1)
				{
					object[] array;
					// CursorLocation is applied only to a recordset created here. A recordset the
					// caller passes in keeps its own location.
					if (objRsSrc == null)
					{
						objRsSrc = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Recordset", ""));
						var newRecordset = RuntimeHelpers.GetObjectValue(objRsSrc);
						var propertyName = "CursorLocation";
						array = new object[]
						{
							Location
						};
						NewLateBinding.LateSet(RuntimeHelpers.GetObjectValue(newRecordset), null, propertyName, array, null, null);
					}
					if (Operators.ConditionalCompareObjectEqual(NewLateBinding.LateGet(objRsSrc, null, "state", new object[0], null, null, null), 1, false))
					{
						NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(objRsSrc), null, "Close", new object[0], null, null, null, true);
					}
					Information.Err().Clear();
					array = new object[]
					{
						strQuery,
						RuntimeHelpers.GetObjectValue(objCnSrc),
						CursorTypeEnum.adOpenKeyset,
						LockTypeEnum.adLockOptimistic
					};
					var recordset = RuntimeHelpers.GetObjectValue(objRsSrc);
					var methodName = "open";
					var copyBack = new bool[4];
					copyBack[0] = true;
					copyBack[1] = true;
					NewLateBinding.LateCall(recordset, null, methodName, array, null, null, copyBack, true);
					if (copyBack[0])
					{
						strQuery = (string)Conversions.ChangeType(RuntimeHelpers.GetObjectValue(array[0]), typeof(string));
					}
					if (copyBack[1])
					{
						objCnSrc = RuntimeHelpers.GetObjectValue(array[1]);
					}
					result = true;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "OpenRecordsetExWithLocation");
				ProjectData.ClearProjectError();
			}
			return result;
		}
		/// <summary>
		/// Opens a new connection into objCnSRC, replacing whatever the caller passed, and then
		/// opens the recordset into objSQLRS. The caller closes both.
		/// </summary>
		public static bool GetSQLRecordSet(ref object objCnSRC, ref object objSQLRS, string strSQLDatabaseName, string strQuery)
		{
			bool result;
			bool check = false;
			try
			{
				if (OpenDBConnectionEx(ref objCnSRC, strSQLDatabaseName))
				{
					// The result only reflects whether the connection opened. Failure to open the
					// recordset is ignored.
					OpenRecordsetEx(ref objCnSRC, ref objSQLRS, strQuery);
					check = true;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "GetSQLRecordSet");
				ProjectData.ClearProjectError();
			}
			result = check;
			return result;
		}
		/// <summary>
		/// Adds a ListView item whose key and text are both cell 0 of the grid row, with an empty
		/// image key.
		/// </summary>
		public static void AddSelectedRowsToListView(ref ListView objlistview, ref DataGridViewRow row)
		{
			// Row cells 0 to 2 must be non-null, or ToString throws.
			ListViewItem listViewItem = objlistview.Items.Add(row.Cells[0].Value.ToString(), row.Cells[0].Value.ToString(), "");
			if (listViewItem.SubItems.Count > 1)
			{
				// When the item already has sub-items, column 1 text and column 2 tag overwrite
				// sub-item 0, which is the item's own text.
				listViewItem.SubItems[0].Text = row.Cells[1].Value.ToString();
				listViewItem.SubItems[0].Tag = row.Cells[2].Value.ToString();
			}
			else
			{
				// A newly added item starts with exactly one sub-item, its own text, so a fresh
				// item takes this branch. Cell 1 becomes the second column's text and cell 2
				// becomes that sub-item's tag.
				var listViewSubItem = new ListViewItem.ListViewSubItem();
				listViewSubItem.Text = row.Cells[1].Value.ToString();
				listViewSubItem.Tag = row.Cells[2].Value.ToString();
				listViewItem.SubItems.Insert(1, listViewSubItem);
			}
		}

		/// <summary>
		/// Returns the user data folder. Reading ConfigurationFilePath calls CommonAppDataPath,
		/// which reads the installer state on first use. A stored CommonAppPath of D:\Data gives
		/// D:\Data plus the product folder name, while a stored path that already ends in that name
		/// is kept as it is. A null stored path throws and lands on the fallback.
		/// </summary>
		public static string RetrieveDataFromConfiguration()
		{
			string result = string.Empty;
			string commonAppDataPath = string.Empty;
			try
			{
				if (File.Exists(ConfigurationFilePath))
				{
					ConfigurationManager.Deserialize();
					// A stored path that already ends with the product folder name is used
					// unchanged. Otherwise the folder name is appended, so both forms resolve to
					// the same folder.
					if (ConfigurationManager.ProductConfig.CommonAppPath.EndsWith("Pelvera Virtualization Management Suite", StringComparison.InvariantCultureIgnoreCase))
					{
						result = ConfigurationManager.ProductConfig.CommonAppPath;
					}
					else
					{
						result = Path.Combine(ConfigurationManager.ProductConfig.CommonAppPath, "Pelvera Virtualization Management Suite");
					}
				}
				else
				{
					int num;
					var stringBuilder = new StringBuilder(300);
					// CSIDL value 46 is CSIDL_COMMON_DOCUMENTS. The path is used only when no
					// configuration file exists yet.
					num = 46;
					mGlob.SHGetFolderPath(IntPtr.Zero, num, IntPtr.Zero, 0, stringBuilder);
					result = Path.Combine(stringBuilder.ToString(), "Pelvera Virtualization Management Suite");
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				Exception exc2 = exc;
				commonAppDataPath = exc2.Message;
				// If anything fails, including reading the configuration, the path falls back to
				// the current user's Documents folder.
				result = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Pelvera Virtualization Management Suite");
				ProjectData.ClearProjectError();
			}
			return result;
		}

		/// <summary>
		/// Works like CurrentPath, but the base folder is the install-state ProgramData value. It
		/// is read afresh on each call, twice when a backslash may be added, and is not taken from
		/// the CommonAppDataPath cache.
		/// </summary>
		public static string CurrentPathNew(ref string AStr_FileName, bool IncludeBackSlash = true)
		{
			string result;
			if (IncludeBackSlash)
			{
				result = Operators.ConcatenateObject(Operators.ConcatenateObject(RetrieveDataFromInstallState("ProgramData"), Microsoft.VisualBasic.Interaction.IIf(Operators.CompareString(Microsoft.VisualBasic.Strings.Right(RetrieveDataFromInstallState("ProgramData"), 1), "\\", false) != 0, "\\", "")), AStr_FileName).ToString();
			}
			else
			{
				result = RetrieveDataFromInstallState("ProgramData") + AStr_FileName;
			}
			return result;
		}
		/// <summary>
		/// Re-reads the configuration into the CommonUserDataPath cache. The CommonApplicationPath
		/// cache is not refreshed here.
		/// </summary>
		public static void RefreshConfigurationData()
		{
			CommonUserDataPath = RetrieveDataFromConfiguration();
		}

		/// <summary>
		/// Callback from the licensing component when the user picks a new data folder. It saves
		/// the path, points the process at the new folder, and may move or copy settings from the
		/// old one. Errors are shown in a message box and are not rethrown.
		/// </summary>
		private static void OnAppDataFolderChange(string oldPath, string newPath)
		{
			try
			{
				// The new path is saved and the cached user data path is refreshed before anything
				// else runs. That way the directory creation and the copy below both target the
				// new location.
				ConfigurationManager.ProductConfig.CommonAppPath = newPath;
				ConfigurationManager.Serialize();
				RefreshConfigurationData();
				if (!Directory.Exists(CommonUserDataPath))
				{
					Directory.CreateDirectory(CommonUserDataPath);
				}
				// Changing the process's current directory affects every relative path opened
				// after this point.
				Environment.CurrentDirectory = CommonUserDataPath;
				var directoryInfo = new DirectoryInfo(CommonUserDataPath);
				// Settings are offered for copying only when the folder really changed and the old
				// folder is a product-named folder. This guards against moving an arbitrary parent
				// directory's contents.
				if (!directoryInfo.FullName.Equals(new DirectoryInfo(oldPath).FullName, StringComparison.InvariantCultureIgnoreCase) && oldPath.EndsWith("\\Pelvera Virtualization Management Suite", StringComparison.InvariantCultureIgnoreCase))
				{
					var settingsCopierConfirmationDialog = new Hyper_V_Suite_Common.Dialogs.SettingsCopierConfirmationDialog();
					var dialogResult = settingsCopierConfirmationDialog.ShowDialog();
					// The flag is set as soon as the dialog has been shown, whatever the user
					// answers.
					blnIsPathChanged = true;
					if (dialogResult == DialogResult.OK)
					{
						// MoveSettings moves the files. Any other OK choice copies them and leaves
						// the old folder in place.
						bool value = settingsCopierConfirmationDialog.SettingsCopierConfirmationDialogResult == Hyper_V_Suite_Common.Dialogs.SettingsCopierConfirmationType.MoveSettings;
						// The old folder is recorded before the copy starts, so it is set even
						// when individual files fail to copy.
						previousAppDataFolder = new DirectoryInfo(oldPath).FullName;
						CopyDirectoryRecursively(new DirectoryInfo(oldPath), directoryInfo, value);
						return;
					}
					// When the dialog is not confirmed, only an empty Settings folder is created
					// in the new location.
					Directory.CreateDirectory(CommonUserDataPath + "\\Settings");
					return;
				}
				else
				{
					// This branch runs when the folder did not really change or when the old
					// folder does not end in the product folder name. Nothing is moved or copied.
					WriteToLog(0, "Move or Copy operation not triggered", "Common", "onappdatafolderchange");
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				Exception exc2 = exc;
				MessageBox.Show("The following error has occurred on changing Application Data Folder: \r\n\r\n" + exc2.Message, "Pelvera Virtualization Management Suite", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				ProjectData.ClearProjectError();
			}
		}

		private static void OnLicenseActivated(Fennodex_LicEvaluation.CReturn licenseStatus, bool isActivated)
		{
			try
			{
				Fennodex_LicEvaluation.CReturn cReturn = licenseStatus;
				if (((Fennodex_LicEvaluation.CReturn.Appeval == cReturn || Fennodex_LicEvaluation.CReturn.AppNFRLicense == cReturn) || Fennodex_LicEvaluation.CReturn.AppMultiServer == cReturn))
				{
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				Exception exc2 = exc;
				WriteToLog(0, exc2.Message, "Common", "OnLicenseActivated");
				ProjectData.ClearProjectError();
			}
		}
		/// <summary>
		/// Opens the product web page in the default browser through the shell. The upgrade
		/// argument is not read. A failure to start the browser is shown in a message box.
		/// </summary>
		private static void OnProductUpgrade(bool upgrade)
		{
			try
			{
				Process.Start("http://www.virtsuite.example");
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				Exception exc2 = exc;
				MessageBox.Show(exc2.Message, "OnProductUpgrade", MessageBoxButtons.OK);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Moves or copies the files of source into destination, then recreates each subfolder and
		/// processes it the same way. When moving, it finally removes source if it is empty.
		/// Deletion works bottom-up: each recursive call removes its own folder before the parent
		/// checks whether it is empty.
		/// </summary>
		private static void CopyDirectoryRecursively(DirectoryInfo source, DirectoryInfo destination, bool moveFiles = false)
		{
			try
			{
				if (moveFiles)
				{
					var files = source.GetFiles();
					for (var i = 0; i < files.Length; i++)
					{
						var fileInfo = files[i];
						try
						{
							// MoveTo throws when a file of the same name already exists at the
							// destination. That file stays in the source, which then keeps the
							// source folder from being deleted.
							fileInfo.MoveTo(Path.Combine(destination.FullName, fileInfo.Name));
						}
						catch (Exception exc)
						{
							ProjectData.SetProjectError(exc);
							WriteToLog(Information.Err().Number, Information.Err().Description, "Common-CopyDirectoryRecursively", "MoveFiles");
							ProjectData.ClearProjectError();
						}
					}
				}
				else
				{
					var files = source.GetFiles();
					for (var i = 0; i < files.Length; i++)
					{
						var fileInfo = files[i];
						try
						{
							// CopyTo does not overwrite, so a file that already exists at the
							// destination throws and is logged. The rest of the files still go
							// through.
							fileInfo.CopyTo(Path.Combine(destination.FullName, fileInfo.Name));
						}
						catch (Exception exc)
						{
							ProjectData.SetProjectError(exc);
							WriteToLog(Information.Err().Number, Information.Err().Description, "Common", "CopyDirectoryRecursively-CopyFiles");
							ProjectData.ClearProjectError();
						}
					}
				}
				// Subfolders are handled only after this folder's own files.
				var directories = source.GetDirectories();
				for (var i = 0; i < directories.Length; i++)
				{
					var directoryInfo = directories[i];
					// The new data folder may lie inside the old one: it is not copied into itself.
					if (directoryInfo.FullName.Equals(new DirectoryInfo(CommonUserDataPath).FullName, StringComparison.InvariantCultureIgnoreCase))
					{
						continue;
					}
					try
					{
						// Each subdirectory is created under the destination and processed
						// recursively. A failure in one subtree is logged and the remaining
						// siblings are still processed.
						CopyDirectoryRecursively(directoryInfo, destination.CreateSubdirectory(directoryInfo.Name), moveFiles);
					}
					catch (Exception exc)
					{
						ProjectData.SetProjectError(exc);
						WriteToLog(Information.Err().Number, Information.Err().Description, "Common", "CopyDirectoryRecursively -Recursive");
						ProjectData.ClearProjectError();
					}
				}
				if (moveFiles)
				{
					try
					{
						// After a move, the source folder is deleted only when it contains no
						// files and no subfolders. Anything that failed to move keeps it in place.
						var directories2 = Directory.GetDirectories(source.FullName);
						if (directories2.Length == 0)
						{
							var files = Directory.GetFiles(source.FullName);
							if (files.Length == 0)
							{
								// Delete without recursion removes only an empty folder, and the
								// checks above make sure it is empty.
								source.Delete();
							}
							else
							{
								WriteToLog(Information.Err().Number, Information.Err().Description, "Common", "CopyDirectoryRecursively-Delete empty directory");
							}
						}
						else
						{
							WriteToLog(Information.Err().Number, Information.Err().Description, "Common", "CopyDirectoryRecursively-Delete empty directory-The directory still contains some sub-directories");
						}
					}
					catch (Exception exc)
					{
						ProjectData.SetProjectError(exc);
						WriteToLog(Information.Err().Number, Information.Err().Description, "Common", "CopyDirectoryRecursively-Delete empty directory");
						ProjectData.ClearProjectError();
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				Exception exc2 = exc;
				MessageBox.Show("Unable to copy existing settings to the new location due to the following error\r\n\r\n" + exc2.Message, "Pelvera Virtualization Management Suite", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				WriteToLog(Information.Err().Number, Information.Err().Description, "Common", "CopyDirectoryRecursively");
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Returns true when a process with the given name is found. GetProcessesByName takes the
		/// name without the .exe extension.
		/// </summary>
		public static bool EnsureApplicationInstanceRunning()
		{
			bool result;
			Process[] processesByName = null;
			var flag = false;
			processesByName = null;
			try
			{
				// Both lookups use the same process name. Any failure to enumerate processes is
				// treated as "running".
				processesByName = Process.GetProcessesByName("Hyper-V Management Suite");
				if (processesByName != null && processesByName.Length > 0)
				{
					flag = true;
				}
				else
				{
					processesByName = null;
					processesByName = Process.GetProcessesByName("Hyper-V Management Suite");
					if (processesByName != null && processesByName.Length > 0)
					{
						flag = true;
					}
				}
			}
			catch (InvalidOperationException exc)
			{
				ProjectData.SetProjectError(exc);
				flag = true;
				WriteToLog(Information.Err().Number, Information.Err().Description, "Common", "EnsureApplicationInstanceRunning");
				ProjectData.ClearProjectError();
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				flag = true;
				WriteToLog(Information.Err().Number, Information.Err().Description, "Common", "EnsureApplicationInstanceRunning");
				ProjectData.ClearProjectError();
			}
			result = flag;
			return result;
		}

		public static void ShowAboutDialog(Form parent, Bitmap productLogo, bool loadAtStartup = false)
		{
			EvalTypeEnum eval = EvalTypeEnum.Eval;
			Fennodex_LicEvaluation fennodex_LicEvaluation = null;
			try
			{
				fennodex_LicEvaluation = new Fennodex_LicEvaluation();
				if (fennodex_LicEvaluation != null)
				{
					fennodex_LicEvaluation.SetAppPath(CommonAppDataPath);
					fennodex_LicEvaluation.ProductLongName = "Pelvera Virtualization Management Suite";
					fennodex_LicEvaluation.ProductShortName = "PelveraVirtualizationManagementSuite";
					fennodex_LicEvaluation.ProductVersion = VersionNumber;
					var productLogFilePath = "Pelvera Virtualization Management Suite.Log";
					// The log file goes into the configured data folder through CurrentPath.
					fennodex_LicEvaluation.ProductLogFilePath = CurrentPath(ref productLogFilePath, true);
					fennodex_LicEvaluation.SetCopyrightString(CopyRight);
					var title = "Pelvera Virtualization Management Suitev2.0";
					var defaultcaption = false;
					fennodex_LicEvaluation.SetProductTitle(title, ref defaultcaption);
					// The evaluation result is cast straight to EvalTypeEnum, so the component's
					// return codes must keep the same order as that enum.
					eval = (EvalTypeEnum)fennodex_LicEvaluation.Evaluation("PelveraVirtualizationManagementSuite", VersionNumber, 1);
					fennodex_LicEvaluation.ModuleDetails.Add(REPORT_MODULE, REPORT_MODULE_VERSION);
					// The analyzer and monitor versions are literals equal to
					// ANALYZER_MODULE_VERSION and MONITOR_MODULE_VERSION.
					fennodex_LicEvaluation.ModuleDetails.Add(ANALYZER_MODULE, "1.0.0");
					fennodex_LicEvaluation.ModuleDetails.Add(MONITOR_MODULE, "1.0.0");
					var parent2 = parent;
					bool loadAtStartup2 = loadAtStartup;
					var productLogo2 = productLogo;
					productLogFilePath = "";
					// An empty file name makes ProgramFilePath return the startup folder with a
					// trailing backslash.
					fennodex_LicEvaluation.ShowAboutDialog(parent2, loadAtStartup2, productLogo2, ProgramFilePath(ref productLogFilePath, true), CommonAppDataPath, CommonUserDataPath, "PelveraVirtualizationManagementSuite", false, appDataFolderChangeCallback, licenseActivatedCallback, upgradeCallback);
					fennodex_LicEvaluation = null;
				}
				else
				{
					MessageBox.Show("Unable to create evaluation component", mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Hand);
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				Exception exc2 = exc;
				MessageBox.Show("Unable to create evaluation component", mVariables.GStr_MsgCap, MessageBoxButtons.OK, MessageBoxIcon.Hand);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Returns true when the host's Hyper-V namespace lists an Msvm_ComputerSystem named after
		/// strComputerName with the hosting-system caption. Credentials pass through three steps in
		/// order. Stored domain credentials fill blank ones, the connection table may switch to
		/// credential-free access, and IsLocalCred forces credential-free access.
		/// </summary>
		public static bool IsHostingComputerSystem(string strComputerName, string strUserName, string strPassword, string strDomainName = "", bool IsLocalCred = false)
		{
			bool result = false;
			bool flag;
			bool flag2 = false;
			ManagementScope managementScope;
			ManagementPath oPath = null;
			managementScope = null;
			var strWindowsVersion = string.Empty;
			flag2 = false;
			try
			{
				// Stored domain credentials are fetched only when both the user name and the
				// password are blank and a domain is given.
				if (string.IsNullOrWhiteSpace(strUserName) & string.IsNullOrWhiteSpace(strPassword) && !string.IsNullOrWhiteSpace(strDomainName))
				{
					ADConnectionManager.GetUserNamePasswordForDomain(strDomainName, ref strUserName, ref strPassword);
				}
				if (!string.IsNullOrWhiteSpace(strDomainName))
				{
					ADConnectionManager.FindUserNameFromConnectionTable(strDomainName, ref strUserName, ref flag2);
				}
				if (IsLocalCred)
				{
					flag2 = true;
				}
				var objConn = new ConnectionOptions();
				objConn.Username = strUserName;
				objConn.Password = strPassword;
				// The version lookup uses the credentials as they were resolved above.
				strWindowsVersion = GetWindowsVersion(strComputerName, strUserName, strPassword);
				// If flag2 was set, either by FindUserNameFromConnectionTable or by IsLocalCred,
				// the connection goes out without credentials, the same as for the local machine.
				if (Operators.CompareString(strComputerName, Environment.MachineName, false) == 0 | flag2)
				{
					if (strWindowsVersion.StartsWith("6.0") || strWindowsVersion.StartsWith("6.1"))
						managementScope = new ManagementScope("\\\\" + strComputerName + "\\root\\virtualization");
					else
						managementScope = new ManagementScope("\\\\" + strComputerName + "\\root\\virtualization\\v2");
				}
				else if (strWindowsVersion.StartsWith("6.0") || strWindowsVersion.StartsWith("6.1"))
				{
					oPath = new ManagementPath("\\\\" + strComputerName + "\\root\\virtualization");
					managementScope = new ManagementScope(oPath, objConn);
				}
				else
				{
					oPath = new ManagementPath("\\\\" + strComputerName + "\\root\\virtualization\\v2");
					managementScope = new ManagementScope(oPath, objConn);
				}
				// Connect throws on failure. The catch logs the error together with the computer
				// name, and the result stays false.
				managementScope.Connect();
				ManagementObjectCollection managementObjectCollection;
				// The query matches on ElementName, so strComputerName must be the name that
				// Hyper-V gives the host's own entry.
				var objQuery = new ObjectQuery("SELECT * FROM Msvm_ComputerSystem Where ElementName='" + EscapeWqlString(strComputerName) + "'");
				var managementObjectSearcher = new ManagementObjectSearcher(managementScope, objQuery);
				managementObjectCollection = managementObjectSearcher.Get();
				ManagementObjectCollection.ManagementObjectEnumerator managementObjectCollectionEnumerator = null;
				try
				{
					managementObjectCollectionEnumerator = managementObjectCollection.GetEnumerator();
					while (managementObjectCollectionEnumerator.MoveNext())
					{
						var managementObject = (ManagementObject)managementObjectCollectionEnumerator.Current;
						// The method returns true only when an Msvm_ComputerSystem whose
						// ElementName equals the computer name has the host caption. No match, or
						// any exception, leaves the result false.
						if (Operators.ConditionalCompareObjectEqual(managementObject["Caption"], "Hosting Computer System", false))
						{
							flag = true;
							return flag;
						}
					}
				}
				finally
				{
					if (managementObjectCollectionEnumerator != null)
					{
						managementObjectCollectionEnumerator.Dispose();
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description + " - " + strComputerName, "mGlob", "IsHostingComputerSystem");
				flag = false;
				result = flag;
				ProjectData.ClearProjectError();
			}

			return result;
		}
		/// <summary>
		/// Reads the Version of Win32_OperatingSystem over root\cimv2 on strHostName through
		/// WMIOpenObjectEx, which provides the WMI service object in obj2 and error details in
		/// obj3. Callers compare the leading digits. "6.1.7601" starts with 6.1 and selects
		/// root\virtualization, while "6.2.9200" or "10.0.17763" selects the v2 namespace.
		/// </summary>
		public static string GetWindowsVersion(string strHostName, string strUserName, string strPassword)
		{
			IEnumerator enumerator = default(IEnumerator);
			string result;
			object obj;
			object obj2 = null;
			object obj3 = null;
			var empty = string.Empty;
			obj = null;
			empty = string.Empty;
			string caption = string.Empty;
			try
			{
				try
				{
					if (WMIOpenObjectEx(strHostName, "root\\cimv2", strUserName, strPassword, ref obj2, ref obj3))
					{
						obj = RuntimeHelpers.GetObjectValue(NewLateBinding.LateGet(obj2, null, "ExecQuery", new object[]
						{
							"SELECT * FROM Win32_OperatingSystem"
						}, null, null, null));
						if (obj != null)
						{
							// The count must be above 0 before the objects are enumerated. An
							// empty result is logged instead.
							if (Operators.ConditionalCompareObjectGreater(NewLateBinding.LateGet(obj, null, "Count", new object[0], null, null, null), 0, false))
							{
								try
								{
									enumerator = ((IEnumerable)obj).GetEnumerator();
									while (enumerator.MoveNext())
									{
										var objectValue = RuntimeHelpers.GetObjectValue(enumerator.Current);
										empty = null;
										Information.Err().Clear();
										if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(NewLateBinding.LateGet(objectValue, null, "Version", new object[0], null, null, null))))
										{
											empty = Conversions.ToString(NewLateBinding.LateGet(objectValue, null, "Version", new object[0], null, null, null));
										}
										// Property errors are cleared and checked per object. If
										// several OS objects are returned, the last one wins.
										if (Information.Err().Number != 0)
											WriteToLog(Information.Err().Number, Information.Err().Description, "PelveraVirtualizationManagementSuite-Common-mGlob", "GetOSInfo-Version");

										// The caption is read and checked for errors but is not
										// part of the return value.
										caption = null;
										Information.Err().Clear();
										if (!Information.IsDBNull(RuntimeHelpers.GetObjectValue(NewLateBinding.LateGet(objectValue, null, "Caption", new object[0], null, null, null))))
										{
											caption = Conversions.ToString(NewLateBinding.LateGet(objectValue, null, "Caption", new object[0], null, null, null));
										}
										if (Information.Err().Number != 0)
											WriteToLog(Information.Err().Number, Information.Err().Description, "PelveraVirtualizationManagementSuite-Common-mGlob", "GetOSInfo-Operating System");
									}
								}
								finally
								{
									if (enumerator is IDisposable)
									{
										((IDisposable)enumerator).Dispose();
									}
								}
							}
							else
							{
								WriteToLog(-1, "No Operating System information available or WMI returned an error.", "PelveraVirtualizationManagementSuite-Common-mGlob", "GetWindowsVersion");
							}
						}
					}
					else if (!Information.IsNothing(RuntimeHelpers.GetObjectValue(obj3)))
					{
						// When the WMI open fails, obj3 carries the error number at index 0 and
						// the text at index 1.
						WriteToLog(Conversions.ToInteger(NewLateBinding.LateIndexGet(RuntimeHelpers.GetObjectValue(obj3), new object[]
						{
							0
						}, null)), Conversions.ToString(Operators.ConcatenateObject(Operators.ConcatenateObject(NewLateBinding.LateIndexGet(RuntimeHelpers.GetObjectValue(obj3), new object[]
						{
							1
						}, null), "\t"), "Connect to computer")), "PelveraVirtualizationManagementSuite-Common-mGlob", "GetWindowsVersion");
					}
					obj2 = null;
				}
				catch (Exception exc)
				{
					ProjectData.SetProjectError(exc);
					// Exceptions from the WMI calls are cleared here without a log entry, and the
					// version read so far is returned.
					ProjectData.ClearProjectError();
				}
			}
			finally
			{
				obj2 = null;
				obj3 = null;
				obj = null;
			}
			// Any failure returns an empty version string, and the callers then choose the v2
			// namespace.
			result = empty;
			return result;
		}
		/// <summary>
		/// Fills the combo box with the saved profiles and makes sure the current user is listed
		/// and selected. With profiles CORP\a and CORP\b and current user CORP\b, index 1 is
		/// selected. With current user CORP\c, that name is appended and index 2 is selected.
		/// </summary>
		public static void LoadExistingProfiles(ref ComboBox cboUserName)
		{
			int num = 0;
			List<string> profiles = new List<string>();
			num = 0;
			try
			{
				cboUserName.Items.Clear();
				profiles = ProfileManagment.GetProfiles();
				cboUserName.Items.AddRange(profiles.ToArray());
				if (cboUserName.Items.Count > 0)
				{
					if (ISEmpty(CurrentUserName))
					{
						// FindStringExact ignores case, so CORP\Alice matches a stored corp\alice.
						num = cboUserName.FindStringExact(Environment.UserDomainName + "\\" + Environment.UserName);
					}
					else
					{
						num = cboUserName.FindStringExact(CurrentUserName);
					}
					if (num == -1)
					{
						if (ISEmpty(CurrentUserName))
						{
							cboUserName.Items.Add(Environment.UserDomainName + "\\" + Environment.UserName);
						}
						else
						{
							cboUserName.Items.Add(CurrentUserName);
						}
					}
				}
				else if (ISEmpty(CurrentUserName))
				{
					cboUserName.Items.Add(Environment.UserDomainName + "\\" + Environment.UserName);
				}
				else
				{
					cboUserName.Items.Add(CurrentUserName);
				}
				if (cboUserName.Items.Count > 0)
				{
					// The index is looked up again rather than reused, so it stays correct even if
					// the combo box sorts its items on Add.
					int selectedIndex = 0;
					if (ISEmpty(CurrentUserName))
					{
						selectedIndex = cboUserName.FindStringExact(Environment.UserDomainName + "\\" + Environment.UserName);
					}
					else
					{
						selectedIndex = cboUserName.FindStringExact(CurrentUserName);
					}
					cboUserName.SelectedIndex = selectedIndex;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "LoadExistingProfiles");
				ProjectData.ClearProjectError();
			}
		}
		public static bool IgnoreKeyboardInputForNodeSelection(ref short KeyCode)
		{
			bool result;
			short num = KeyCode;
			// Only Enter (13) and Space (32) count as selection keys. Every other key is reported
			// as ignorable.
			if (num == 13 || num == 32)
			{
				result = false;
			}
			else
			{
				result = true;
			}
			return result;
		}
		/// <summary>
		/// Only direct children are counted: NextNode walks siblings and never descends into
		/// grandchildren.
		/// </summary>
		public static short GetChildSelCount(ref TreeNode ANode)
		{
			short result;
			// The node must have at least one child. With no children, FirstNode is null and the
			// first Checked read throws.
			var node = ANode.FirstNode;
			short num = 0;
			do
			{
				if (node.Checked)
				{
					checked
					{
						// The checked block makes a count past short.MaxValue throw instead of
						// wrapping.
						num = (short) (num + 1);
					}
				}
				node = node.NextNode;
			}
			while (node != null);
			result = num;
			return result;
		}

		/// <summary>
		/// blnIsDNS is an optional by-reference flag, so a caller that omits it gets no DNS result.
		/// </summary>
		public static string GetPDCName(string strInputtedDomainName, [Optional][DefaultParameterValue(false)] ref bool blnIsDNS)
		{
			DOMAIN_CONTROLLER_INFO dCName = default(DOMAIN_CONTROLLER_INFO);
			string domainControllerName;

			var ptr = IntPtr.Zero;
			dCName = default(DOMAIN_CONTROLLER_INFO);
			try
			{
				if (!string.IsNullOrEmpty(strInputtedDomainName))
				{
					// DS_FLAGS_NONE returns any available DC, not necessarily the PDC.
					int num = DsGetDcName("", strInputtedDomainName, 0, "", DsGetDcNameFlags.DS_FLAGS_NONE, ref ptr);
					// 0 means success, and only then is the returned buffer read and freed.
					if (num == 0)
					{
						var structure = Marshal.PtrToStructure(ptr, typeof(DOMAIN_CONTROLLER_INFO));
						// The structure is copied out by PtrToStructure before the NetApi buffer
						// is freed. Its strings are already managed copies at that point, so
						// freeing the buffer here does not invalidate them.
						NetApiBufferFree(ptr);
						DOMAIN_CONTROLLER_INFO controllerInfo;
						if (structure == null)
						{
							controllerInfo = default(DOMAIN_CONTROLLER_INFO);
						}
						else
						{
							controllerInfo = (DOMAIN_CONTROLLER_INFO)structure;
						}
						dCName = controllerInfo;
						// An Internet address type marks the DC as found by DNS. A NetBIOS address
						// clears the flag.
						if (dCName.DomainControllerAddressType == DsAddressType.DS_INET_ADDRESS)
						{
							blnIsDNS = true;
						}
						else
						{
							blnIsDNS = false;
						}
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "GetPDCName");
				ProjectData.ClearProjectError();
			}
			finally
			{
			}
			// A null or empty domain, or a failed lookup, returns null and leaves blnIsDNS as it
			// was.
			domainControllerName = dCName.DomainControllerName;
			return domainControllerName;
		}

		/// <summary>
		/// Fills the tree with the hosts stored for one domain. It opens the file-based or SQL
		/// store according to BackEndDatabase and selects the servers-table rows for the domain.
		/// Each Host Name goes under a Domain Controllers or Servers/Workstations group of
		/// ANodeDomain, or at the top of the tree when there is no domain node. The recordset and
		/// connection are then closed with the helpers of the same back end.
		/// </summary>
		public static void AddNodes(ref TreeView ATree, ref TreeNode ANodeDomain, ref bool ABWithSelectedPicture, ref string AStr_SelPict, [Optional][DefaultParameterValue("")] ref string AStr_DomainName, [Optional][DefaultParameterValue(true)] ref bool ABWithRoot)
		{
			bool flag;
			short num;

			object objectValue = new object();
			object obj = null;
			TreeNode treeNode;
			object obj2 = null;
			bool flag2;
			string str = string.Empty;
			flag = false;
			flag2 = false;
			try
			{
				// With a root node, the domain name is that node's text. Otherwise it is
				// AStr_DomainName.
				if (ABWithRoot && ANodeDomain != null)
				{
					str = ANodeDomain.Text;
				}
				else
				{
					str = AStr_DomainName;
				}
				if (ADConnectionManager.BackEndDatabase == 0)
				{
					obj = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Connection", ""));
					obj2 = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Recordset", ""));
					var sSettingsPath = "HyperVMain.lst";
					// The file-based store is the HyperVMain.lst file in the configured data
					// folder.
					flag = OpenConnection(ref obj, CurrentPath(ref sSettingsPath, true));
				}
				else
				{
					flag = OpenDBConnectionEx(ref obj, ADConnectionManager.GetSQLDBName());
				}
				if (flag)
				{
					if (ADConnectionManager.BackEndDatabase == 0)
					{
						flag2 = OpenRecordSet(ref obj2, "Select distinct * from tblADServers where [Domain Name]=" + Quotes(str), RuntimeHelpers.GetObjectValue(obj), CursorTypeEnum.adOpenForwardOnly, LockTypeEnum.adLockReadOnly, CursorLocationEnum.adUseClient);
					}
					else
					{
						// The SQL table name is the prefix from GetSQLTablesName followed by
						// MainDBtblADServers, so prefix X gives [XMainDBtblADServers].
						flag2 = OpenRecordsetEx(ref obj, ref obj2, "Select distinct * from [" + ADConnectionManager.GetSQLTablesName() + "MainDBtblADServers] where [Domain Name]=" + Quotes(str));
						// The SQL branch treats the recordset as opened even when OpenRecordsetEx
						// reports failure. A recordset that never opened then fails at the EOF
						// read and lands in the catch.
						flag2 = true;
					}
					if (flag2)
					{
						num = 0;
						if (ABWithRoot && ANodeDomain != null)
						{
							// EOF on the first read means the domain has no stored hosts. The
							// domain node must already have a first child, because that child is
							// relabelled as the error entry.
							if (Conversions.ToBoolean(NewLateBinding.LateGet(obj2, null, "EOF", new object[0], null, null, null)))
							{
								ANodeDomain.FirstNode.Text = "No Servers/Workstations found";
								ANodeDomain.ImageKey = "domainerror";
								ANodeDomain.FirstNode.ImageKey = "computererror";
								ANodeDomain.FirstNode.SelectedImageKey = "computererror";
							}
							else
							{
								// The first child is taken to be a placeholder node, which is
								// replaced by the real list.
								ANodeDomain.Nodes[0].Remove();
								// Rows are read one at a time until EOF, with MoveNext at the end
								// of each pass.
								while (Conversions.ToBoolean(Operators.NotObject(NewLateBinding.LateGet(obj2, null, "EOF", new object[0], null, null, null))))
								{
									var text = NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
									{
										"Server Type"
									}, null), null, "value", new object[0], null, null, null).ToString();
									// Rows whose Server Type is DC go under the Domain Controllers
									// group. All other rows go under Servers/Workstations.
									if (Operators.CompareString(text, DC_KEY, false) == 0)
									{
										if (ANodeDomain != null)
										{
											if (!ANodeDomain.Nodes.ContainsKey(DC_KEY))
											{
												// Each group node is created on the first row of its
												// type and keyed by DC_KEY or WK_KEY, so ContainsKey
												// finds it for later rows.
												treeNode = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT);
												treeNode.Tag = DC_KEY;
											}
											// Child keys take the form "D" + domain + "\" + host.
											// A host already present under the group is not added
											// again.
											if ((ANodeDomain != null) & !ANodeDomain.Nodes[DC_KEY].Nodes.ContainsKey(Conversions.ToString(Operators.ConcatenateObject("D" + ANodeDomain.Text + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null)))))
											{
												// Domain CORP and host HV01 give the key DCORP\HV01
												// and the text HV01, with AStr_SelPict as both the
												// image key and the selected image key.
												treeNode = ANodeDomain.Nodes[DC_KEY].Nodes.Add(Conversions.ToString(Operators.ConcatenateObject("D" + ANodeDomain.Text + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
												{
													"Host Name"
												}, null), null, "value", new object[0], null, null, null))), Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
												{
													"Host Name"
												}, null), null, "value", new object[0], null, null, null)), AStr_SelPict, AStr_SelPict);
												treeNode.Tag = "server";
												if (ABWithSelectedPicture)
												{
													// With ABWithSelectedPicture set, the selected image
													// switches to greencomputersel.
													treeNode.SelectedImageKey = "greencomputersel";
												}
											}
										}
										else
										{
											// With no domain node, a host is added at the top
											// level without the duplicate-key check that the
											// grouped adds perform.
											ATree.Nodes.Add(Conversions.ToString(Operators.ConcatenateObject("D" + str + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null))), Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null)), AStr_SelPict, AStr_SelPict).Tag = "server";
										}
									}
									else if (ANodeDomain != null)
									{
										if (!ANodeDomain.Nodes.ContainsKey(WK_KEY))
										{
											treeNode = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT);
											treeNode.Tag = WK_KEY;
										}
										if (!ANodeDomain.Nodes[WK_KEY].Nodes.ContainsKey(Conversions.ToString(Operators.ConcatenateObject("D" + ANodeDomain.Text + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
										{
											"Host Name"
										}, null), null, "value", new object[0], null, null, null)))))
										{
											treeNode = ANodeDomain.Nodes[WK_KEY].Nodes.Add(Conversions.ToString(Operators.ConcatenateObject("D" + ANodeDomain.Text + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null))), Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null)), AStr_SelPict, AStr_SelPict);
											treeNode.Tag = "server";
											if (ABWithSelectedPicture)
											{
												treeNode.SelectedImageKey = "greencomputersel";
											}
										}
									}
									else
									{
										ATree.Nodes.Add(Conversions.ToString(Operators.ConcatenateObject("D" + str + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
										{
											"Host Name"
										}, null), null, "value", new object[0], null, null, null))), Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
										{
											"Host Name"
										}, null), null, "value", new object[0], null, null, null)), AStr_SelPict, AStr_SelPict).Tag = "server";
									}
									NewLateBinding.LateCall(obj2, null, "MoveNext", new object[0], null, null, null, true);
								}
							}
						}
						else
						{
							// Without a root, the whole tree is cleared and hosts are added at top
							// level, keyed by the domain name that was passed in.
							ATree.Nodes.Clear();
							if (Conversions.ToBoolean(NewLateBinding.LateGet(obj2, null, "EOF", new object[0], null, null, null)))
							{
								// An empty result leaves a single node with an empty key, the
								// message text and the domainerror image.
								ATree.Nodes.Add("", "No Servers/Workstations found", "domainerror");
							}
							else
							{
								while (Conversions.ToBoolean(Operators.NotObject(NewLateBinding.LateGet(obj2, null, "EOF", new object[0], null, null, null))))
								{
									string obj3 = NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
									{
										"Server Type"
									}, null), null, "value", new object[0], null, null, null).ToString();
									if (Operators.CompareString(obj3, DC_KEY, false) == 0)
									{
										if (ANodeDomain != null)
										{
											if (!ANodeDomain.Nodes.ContainsKey(DC_KEY))
											{
												treeNode = ANodeDomain.Nodes.Add(DC_KEY, DC_TEXT);
												treeNode.Tag = DC_KEY;
											}
											if (!ANodeDomain.Nodes[DC_KEY].Nodes.ContainsKey(Conversions.ToString(Operators.ConcatenateObject("D" + ANodeDomain.Text + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null)))))
											{
												treeNode = ANodeDomain.Nodes[DC_KEY].Nodes.Add(Conversions.ToString(Operators.ConcatenateObject("D" + ANodeDomain.Text + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
												{
													"Host Name"
												}, null), null, "value", new object[0], null, null, null))), Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
												{
													"Host Name"
												}, null), null, "value", new object[0], null, null, null)), AStr_SelPict, AStr_SelPict);
												treeNode.Tag = "server";
												if (ABWithSelectedPicture)
												{
													treeNode.SelectedImageKey = "greencomputersel";
												}
											}
										}
										else
										{
											ATree.Nodes.Add(Conversions.ToString(Operators.ConcatenateObject("D" + str + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null))), Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null)), AStr_SelPict, AStr_SelPict).Tag = "server";
										}
									}
									else if (ANodeDomain != null)
									{
										if (!ANodeDomain.Nodes.ContainsKey(WK_KEY))
										{
											treeNode = ANodeDomain.Nodes.Add(WK_KEY, WK_TEXT);
											treeNode.Tag = WK_KEY;
										}
										if (!ANodeDomain.Nodes[WK_KEY].Nodes.ContainsKey(Conversions.ToString(Operators.ConcatenateObject("D" + ANodeDomain.Text + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
										{
											"Host Name"
										}, null), null, "value", new object[0], null, null, null)))))
										{
											treeNode = ANodeDomain.Nodes[WK_KEY].Nodes.Add(Conversions.ToString(Operators.ConcatenateObject("D" + ANodeDomain.Text + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null))), Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
											{
												"Host Name"
											}, null), null, "value", new object[0], null, null, null)), AStr_SelPict, AStr_SelPict);
											treeNode.Tag = "server";
											if (ABWithSelectedPicture)
											{
												treeNode.SelectedImageKey = "greencomputersel";
											}
										}
									}
									else
									{
										ATree.Nodes.Add(Conversions.ToString(Operators.ConcatenateObject("D" + str + "\\", NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
										{
											"Host Name"
										}, null), null, "value", new object[0], null, null, null))), Conversions.ToString(NewLateBinding.LateGet(NewLateBinding.LateIndexGet(obj2, new object[]
										{
											"Host Name"
										}, null), null, "value", new object[0], null, null, null)), AStr_SelPict, AStr_SelPict).Tag = "server";
									}
									NewLateBinding.LateCall(obj2, null, "MoveNext", new object[0], null, null, null, true);
								}
							}
						}
					}
					// The recordset is closed only when the connection opened. The connection
					// close below runs in both cases.
					if (ADConnectionManager.BackEndDatabase == 0)
					{
						bool flag3 = true;
						CloseRecordset(ref obj2, ref flag3);
					}
					else
					{
						CloseRecordsetEx(ref obj2);
					}
				}
				if (ADConnectionManager.BackEndDatabase == 0)
				{
					CloseConnection(ref obj);
				}
				else
				{
					CloseDBConnectionEx(ref obj);
				}
				return;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				// On failure the COM references are only dropped, not closed.
				if (obj != null)
				{
					obj = null;
				}
				if (obj2 != null)
				{
					obj2 = null;
				}
				ProjectData.ClearProjectError();
				return;
			}
			finally
			{
			}
		}

		/// <summary>
		/// Resolves a SID to DOMAIN\name text on systemname, writes it to username and also returns
		/// it. For domain CORP and account alice, the returned lengths 4 and 5 give "CORP\alice".
		/// </summary>
		public static string TranslateAccountSid(SecurityIdentifier sid, string systemname, ref string username, ref string Type)
		{
			string result;
			var lookupResult = 0L;
			// 101 bytes is enough for any binary SID. A SID holds at most 15 sub-authorities,
			// which is 8 + 15*4 = 68 bytes.
			byte[] sidBytes = new byte[101];
			var domainNameLength = 0;
			var sidUse = 0;
			var text = "";
			var accountNameBuffer = string.Empty;
			string domainNameBuffer = string.Empty;
			domainNameBuffer = string.Empty;
			var accountNameLength = 0;
			try
			{
				// username is cleared first, so an exception during the lookup leaves it, and the
				// return value, empty rather than UNKNOWN_ACCOUNT.
				username = "";
				// GetBinaryForm writes the SID at offset 0, and the array must be at least
				// sid.BinaryLength bytes long.
				sid.GetBinaryForm(sidBytes, 0);
				// The first call passes zero-length buffers so that the lookup reports the account
				// and domain name lengths it needs. The buffers are then sized from those lengths
				// and the lookup runs a second time.
				lookupResult = LookupAccountSid(ref systemname, sidBytes, ref accountNameBuffer, ref accountNameLength, ref domainNameBuffer, ref domainNameLength, ref sidUse) ? -1 : 0;
				// Each buffer gets one extra character for the terminating null. The second lookup
				// writes the real lengths back, and the Substring calls below use those lengths.
				accountNameBuffer = Strings.StrDup(accountNameLength + 1, " ");
				domainNameBuffer = Strings.StrDup(domainNameLength + 1, " ");
				lookupResult = LookupAccountSid(ref systemname, sidBytes, ref accountNameBuffer, ref accountNameLength, ref domainNameBuffer, ref domainNameLength, ref sidUse) ? -1 : 0;
				text = domainNameBuffer.Substring(0, domainNameLength) + "\\" + accountNameBuffer.Substring(0, accountNameLength);
				// A SID with no domain part yields "\name". That case is reduced to the bare name.
				// A SID that resolves to nothing at all yields just "\", which becomes empty and
				// is then reported as UNKNOWN_ACCOUNT.
				if (text.StartsWith("\\"))
				{
					text = Strings.Trim(text.Replace("\\", ""));
				}
				if (string.IsNullOrEmpty(text))
				{
					username = UNKNOWN_ACCOUNT;
				}
				else
				{
					username = text;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				text = "";
				ProjectData.ClearProjectError();
			}
			finally
			{
				accountNameBuffer = null;
				domainNameBuffer = null;
			}
			result = username;
			return result;
		}

		/// <summary>
		/// For example, iType 2 gives "Group" and 9 gives an empty string. The long is cast to int
		/// before the switch.
		/// </summary>
		public static void GetSidUsage(long iType, ref string SidType)
		{
			try
			{
				SidType = "";
				long num = iType;
				// The codes follow the Windows SID_NAME_USE values, 1 to 8. Any other value yields
				// an empty string.
				switch ((int)num)
				{
					case 1:
						SidType = "User";
						break;
					case 2:
						SidType = "Group";
						break;
					case 3:
						SidType = "Domain Sid";
						break;
					case 4:
						SidType = "Alias";
						break;
					case 5:
						SidType = "Well Known Sid";
						break;
					case 6:
						SidType = "Deleted Account";
						break;
					case 7:
						SidType = "Unknown";
						break;
					case 8:
						SidType = "Computer";
						break;
					default:
						SidType = "";
						break;
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "GetSidUsage");
				ProjectData.ClearProjectError();
			}
		}

		public static void InitTaskLog(string InputPath, ref StreamWriter InputWriter)
		{
			// The header is indented by 24 spaces. The version is written as a fixed "v2.0" rather
			// than taken from VersionNumber.
			InputWriter.WriteLine(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Operators.ConcatenateObject(Strings.Space(24), "Pelvera Virtualization Management Suite"), Strings.Space(1)), "v2.0"), Strings.Space(1)));
			InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------");
			InputWriter.WriteLine(CopyRight);
			InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------");
			InputWriter.WriteLine("Current Server   : " + Interaction.Environ("COMPUTERNAME"));
			InputWriter.WriteLine("Operating System : " + new Microsoft.VisualBasic.Devices.ComputerInfo().OSFullName);
			InputWriter.WriteLine("-----------------------------------------------------------------------------------------------------------");
		}
		/// <summary>
		/// Makes sure the database settings file exists, then rewrites its single row with the
		/// given values.
		/// </summary>
		public static void CheckandCreateDatabaseSettings(string SettingsFileName, string Database, bool IsWindows = false, string SQLServerName = "", string SQLServerUserName = "", int EnumSettings = 0, bool DatabaseOption = true, string ShowModules = "ShowAll")
		{
			var dataSet = new DataSet(DATABASE_PROFILE);
			try
			{
				// An empty settings file is created first so that the ReadXml in
				// CreateDatabaseXMLFile has a file to read.
				if (!File.Exists(SettingsFileName))
				{
					// An empty DataSet named DATABASEPROFILE writes only an empty root element.
					dataSet.WriteXml(SettingsFileName);
				}
				CreateDatabaseXMLFile(SettingsFileName, Database, DatabaseOption, IsWindows, SQLServerName, SQLServerUserName, EnumSettings, ShowModules);
				return;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "CheckandCreateDatabaseSettings");
				ProjectData.ClearProjectError();
				return;
			}
			finally
			{
				dataSet = null;
			}
		}
		/// <summary>
		/// Columns are added by name only, so they are string columns: IsWindows is stored as
		/// "True" or "False" and EnumSettings as its digits. Rows are filled by position, so an
		/// existing file's first table must have these seven columns in this order. Otherwise the
		/// write throws and is logged, and the file stays as it was.
		/// </summary>
		public static void CreateDatabaseXMLFile(string FilePath, string Database, bool DatabaseOption, bool IsWindows = false, string SQLServerName = null, string SQLServerUserName = null, int EnumSettings = 0, string ShowModules = "ShowAll")
		{
			var dataSet = new DataSet(DATABASE_PROFILE);
			try
			{
				dataSet.ReadXml(FilePath);
				if (dataSet.Tables.Count <= 0)
				{
					var dataTable = new DataTable("Database Details");
					dataTable.Columns.Add("DATABASE");
					dataTable.Columns.Add("Iswindows");
					dataTable.Columns.Add("SQLServerName");
					dataTable.Columns.Add("SQLServerUserName");
					dataTable.Columns.Add("EnumMode");
					dataTable.Columns.Add("IsSingleDatabaseSupported");
					dataTable.Columns.Add("ShowModules");


					var dataRow = dataTable.NewRow();
					dataRow[0] = Database;
					dataRow[1] = IsWindows;
					dataRow[2] = SQLServerName;
					dataRow[3] = SQLServerUserName;
					dataRow[4] = EnumSettings;

					dataRow[5] = DatabaseOption;
					dataRow[6] = ShowModules;
					dataTable.Rows.Add(dataRow);
					dataRow = null;
					// A freshly written empty file reads back with no tables, and that is the case
					// in which this table is added.
					if (!dataSet.Tables.Contains(dataTable.TableName))
					{
						dataSet.Tables.Add(dataTable);
					}
					dataTable = null;
				}
				else
				{
					// The database settings file always holds a single row. Earlier rows are
					// cleared before the new one is written.
					dataSet.Tables[0].Rows.Clear();
					var dataRow = dataSet.Tables[0].NewRow();
					dataRow[0] = Database;
					dataRow[1] = IsWindows;
					dataRow[2] = SQLServerName;
					dataRow[3] = SQLServerUserName;
					dataRow[4] = EnumSettings;
					dataRow[5] = DatabaseOption;
					dataRow[6] = ShowModules;
					dataSet.Tables[0].Rows.Add(dataRow);
					dataRow = null;
				}

				dataSet.AcceptChanges();
				dataSet.WriteXml(FilePath);
				return;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "CreateDatabaseXMLFile");
				ProjectData.ClearProjectError();
				return;
			}
			finally
			{
				dataSet = null;
			}
		}
		/// <summary>
		/// Follows the same create-then-write pattern as CheckandCreateDatabaseSettings, for the
		/// schedules file with the root element Schedules.
		/// </summary>
		public static void CheckandCreateTaskSettings(string SettingsFileName, string TaskName, string BackEnd, bool IsSingleDB, short EnumMode)
		{
			var dataSet = new DataSet(SCHEDULE_PROFILE);
			try
			{
				if (!File.Exists(SettingsFileName))
				{
					dataSet.WriteXml(SettingsFileName);
				}
				CreateTaskXMLFile(SettingsFileName, TaskName, BackEnd, IsSingleDB, EnumMode);
				return;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "CheckandCreateTaskSettings");
				ProjectData.ClearProjectError();
				return;
			}
			finally
			{
				dataSet = null;
			}
		}
		/// <summary>
		/// Adds or updates one task row keyed by TaskName. With tasks A and B in the file, a call
		/// for B overwrites B's values and a call for C appends a third row. A newly created table
		/// also takes the name Database Details.
		/// </summary>
		public static void CreateTaskXMLFile(string FilePath, string TaskName, string BackEnd, bool IsSingleDb, short EnumMode)
		{
			var dataSet = new DataSet(SCHEDULE_PROFILE);
			try
			{
				dataSet.ReadXml(FilePath);
				if (dataSet.Tables.Count <= 0)
				{
					var dataTable = new DataTable("Database Details");
					dataTable.Columns.Add("TaskName");
					dataTable.Columns.Add("BackEnd");
					dataTable.Columns.Add("IsSingleDatabaseSupported");
					dataTable.Columns.Add("EnumMode");
					var array = new DataColumn[1];
					array[0] = dataTable.Columns["TaskName"];
					dataTable.PrimaryKey = array;
					var dataRow = dataTable.NewRow();
					dataRow[0] = TaskName;
					dataRow[1] = BackEnd;
					dataRow[2] = IsSingleDb;
					dataRow[3] = EnumMode;
					dataTable.Rows.Add(dataRow);
					dataRow = null;
					if (!dataSet.Tables.Contains(dataTable.TableName))
					{
						dataSet.Tables.Add(dataTable);
					}
					dataTable = null;
				}
				else
				{
					var existingTable = dataSet.Tables[0];
					var array = new DataColumn[1];
					// TaskName is made the primary key so that Rows.Find can locate a task. An
					// existing task is overwritten in place, which keeps one row per task.
					array[0] = dataSet.Tables[0].Columns["TaskName"];
					// Setting a primary key on a table that already holds two rows with the same
					// TaskName throws. The error is logged and the file is not rewritten.
					existingTable.PrimaryKey = array;
					var dataRow = dataSet.Tables[0].Rows.Find(TaskName);
					if (dataRow != null)
					{
						dataRow[0] = TaskName;
						dataRow[1] = BackEnd;
						dataRow[2] = IsSingleDb;
						dataRow[3] = EnumMode;
					}
					else
					{
						dataRow = dataSet.Tables[0].NewRow();
						dataRow[0] = TaskName;
						dataRow[1] = BackEnd;
						dataRow[2] = IsSingleDb;
						dataRow[3] = EnumMode;
						dataSet.Tables[0].Rows.Add(dataRow);
					}
					dataRow = null;
				}
				dataSet.AcceptChanges();
				dataSet.WriteXml(FilePath);
				return;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "CreateTaskXMLFile");
				ProjectData.ClearProjectError();
				return;
			}
			finally
			{
				dataSet = null;
			}
		}

		/// <summary>
		/// Removes one task row by name and rewrites the file. A missing file makes ReadXml throw,
		/// and the error is logged.
		/// </summary>
		public static void RemoveFromTaskXML(string FilePath, string TaskName)
		{
			var dataSet = new DataSet(SCHEDULE_PROFILE);
			int index= 0;
			try
			{
				dataSet.ReadXml(FilePath);
				// This condition is always true. A file with no tables throws on Tables[0], and
				// the exception is logged.
				if (dataSet.Tables.Count >= 0)
				{
					var taskTable = dataSet.Tables[0];
					var array = new DataColumn[1];
					array[0] = dataSet.Tables[0].Columns["TaskName"];
					taskTable.PrimaryKey = array;
					index = 0;
					// Find returns null for an unknown task, and IndexOf(null) gives -1, so
					// nothing is removed. The file is still rewritten.
					index = dataSet.Tables[0].Rows.IndexOf(dataSet.Tables[0].Rows.Find(TaskName));
					if (index > -1)
					{
						dataSet.Tables[0].Rows.RemoveAt(index);
					}
					dataSet.Tables[0].AcceptChanges();
					dataSet.WriteXml(FilePath);
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "RemoveFromTaskXML");
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Empties a table in the store that OpenConnection opens. The statement uses the DELETE *
		/// form with the table name in brackets, and no condition can be given. The method returns
		/// true when Execute completes and false on any error, which is not logged.
		/// </summary>
		public static bool ZapTable(string Astr_TableName, string Astr_DbName)
		{
			ProjectData.ClearProjectError();
			object connection;
			bool result;
			try
			{
				connection = RuntimeHelpers.GetObjectValue(Interaction.CreateObject("ADODB.Connection", ""));
				OpenConnection(ref connection, Astr_DbName);
				NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(connection), null, "Execute", new object[]
				{
					"DELETE * FROM [" + Astr_TableName + "]",
					Missing.Value,
					128
				}, null, null, null, true);
				CloseConnection(ref connection);
				result = true;
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				result = false;
				ProjectData.ClearProjectError();
			}
			return result;
		}

		/// <summary>
		/// Despite the Zap prefix, this runs DROP TABLE, so the table's definition goes with its
		/// rows. It needs the SQL back end, and otherwise nothing runs and the result is false.
		/// </summary>
		public static bool ZapTableSQL(string Astr_TableName, string Astr_DbName)
		{
			var SQLQuery = string.Empty;
			bool check = false;
			object obj = null;
			SQLQuery = string.Empty;
			try
			{
				if (OpenDBConnectionEx(ref obj, Astr_DbName))
				{
					NewLateBinding.LateCall(RuntimeHelpers.GetObjectValue(obj), null, "Execute", new object[]
					{
						"DROP TABLE [" + Astr_TableName + "]",
						Missing.Value,
						adExecuteNoRecords
					}, null, null, null, true);
					check = true;
				}
				CloseDBConnectionEx(ref obj);
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "ZapSQLTable");
				ProjectData.ClearProjectError();
			}
			return check;
		}
		public static bool CheckSQLdbExistence(string Dbname)
		{
			bool result;
			object obj;
			var num = 0;
			SqlConnection sqlConnection = new SqlConnection();
			var check = false;
			string empty;
			string check2 = string.Empty;
			obj = null;
			num = 0;
			string SQLQuery;
			SQLQuery = string.Empty;
			empty = string.Empty;
			result = false;
			check2 = string.Empty;
			try
			{
				if (ADConnectionManager.BackEndDatabase == 1)
				{
					SQLQuery = "Select count(*) from sys.databases where name= @name";
					if (OpenSQLConnection(ref sqlConnection, "Master"))
					{
						var sqlCommand = new SqlCommand(SQLQuery, sqlConnection);
						sqlCommand.Parameters.AddWithValue("@name", Dbname ?? string.Empty);
						obj = sqlCommand;
						num = Conversions.ToInteger(sqlCommand.ExecuteScalar());
						if (num > 0)
						{
							result = true;
						}
						else
						{
							result = false;
						}
					}
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "CheckSQLdbExistence");
				CloseSQLConnection(ref sqlConnection, false);
				ProjectData.ClearProjectError();
			}
			finally
			{
				sqlConnection = null;
				obj = null;
			}
			check = result;
			return check;
		}

		/// <summary>
		/// SingleDB checks "HyperVManagementSuite", and MultipleDB on a machine named HV01 checks
		/// "HyperVManagementSuite-HV01". A mode that matches neither leaves the name null, which
		/// CheckSQLdbExistence sends as an empty string.
		/// </summary>
		public static string GetDBNameForSQL(SQLDatabaseCreation DBCreationMode)
		{
			string result = default(string);
			try
			{
				if (DBCreationMode == SQLDatabaseCreation.SingleDB)
				{
					result = "HyperVManagementSuite";
				}
				else if (DBCreationMode == SQLDatabaseCreation.MultipleDB)
				{
					result = "HyperVManagementSuite-" + Environment.MachineName;
				}
				// The result depends only on whether the computed name exists. If it exists, the
				// fixed name "HyperVManagementSuite" is returned. Otherwise the product short name
				// is returned. The mode-specific name is used only for the check.
				if (CheckSQLdbExistence(result))
				{
					result = "HyperVManagementSuite";
				}
				else
				{
					result = "PelveraVirtualizationManagementSuite";
				}
			}
			catch (Exception exc)
			{
				ProjectData.SetProjectError(exc);
				WriteToLog(Information.Err().Number, Information.Err().Description, MODULE_NAME, "GetDBNameForSQL");
				ProjectData.ClearProjectError();
			}
			return result;
		}
	}
}
