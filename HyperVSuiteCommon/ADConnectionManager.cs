using System;
using System.Data;

namespace Hyper_V_Suite_Common
{
	// The process-wide back-end settings (0 = Access/Jet, 1 = SQL Server) and the credentials the
	// suite connects with. The callers set them from the settings files they read.
	public static class ADConnectionManager
	{
		public enum AuthenticationMode
		{
			eWindowsAuthentication = 0,
			eSQLAuthentication = 1
		}
		public enum DatabaseType
		{
			MSAccess = 0,
			MSSQL = 1
		}
		public enum eBackEndDatabase
		{
			eAccess = 0,
			eSQL = 1,
			AccessDB = 0
		}
		// The members below name the value that selects the Jet branch in their callers (009).
		public enum DBSource
		{
			AccessDB = 0
		}
		public enum CDatabaseMode
		{
			AccessDatabase = 0
		}
		public enum BackEndDatabaseType
		{
			ACCESSDB = 0
		}
		public enum BackEndDatabase_TYPE
		{
			Access = 0
		}
		public enum DBType
		{
			MsSQL = 0
		}

		public static int BackEndDatabase { get; set; }
		public static int CurrentAuthMode { get; set; }
		public static string SQLServerName { get; set; }
		public static string SQLServerUserName { get; set; }
		public static string SQLServerUserPassword { get; set; }
		public static mGlob.SQLDatabaseCreation SQLDatabaseCreation { get; set; }

		// Credentials per domain: Domain Name, User Name, Password, IsLocal ("1" connects without
		// credentials, as for the local machine).
		public static readonly DataTable ConnectionTable = CreateConnectionTable();

		private static DataTable CreateConnectionTable()
		{
			var table = new DataTable("Connections");
			table.Columns.Add("Domain Name");
			table.Columns.Add("User Name");
			table.Columns.Add("Password");
			table.Columns.Add("IsLocal");
			return table;
		}

		// The prefix of every SQL Server table name.
		public static string GetSQLTablesName()
		{
			return string.Empty;
		}

		// The suite's SQL Server database: the name GetDBNameForSQL chose, else the product name;
		// per computer, the machine name is appended.
		public static string GetSQLDBName()
		{
			string name = string.IsNullOrEmpty(mGlob.VIRTUALIZATIONSQLDBNAME) ? mGlob.HYPERV_SUITE : mGlob.VIRTUALIZATIONSQLDBNAME;
			if (SQLDatabaseCreation == mGlob.SQLDatabaseCreation.MultipleDB)
			{
				name = name + "-" + Environment.MachineName;
			}
			return name;
		}

		private static DataRow FindConnection(string domain)
		{
			foreach (DataRow row in ConnectionTable.Rows)
			{
				if (string.Equals(row["Domain Name"].ToString(), domain, StringComparison.OrdinalIgnoreCase))
				{
					return row;
				}
			}
			return null;
		}

		// Leaves both values as they are when the domain has no entry.
		public static bool GetUserNamePasswordForDomain(string domain, ref string userName, ref string password)
		{
			DataRow row = FindConnection(domain);
			if (row == null)
			{
				return false;
			}
			userName = row["User Name"].ToString();
			password = row["Password"].ToString();
			return true;
		}

		public static bool FindUserNameFromConnectionTable(string domain, ref string userName, ref bool isLocal)
		{
			DataRow row = FindConnection(domain);
			if (row == null)
			{
				return false;
			}
			userName = row["User Name"].ToString();
			isLocal = row["IsLocal"].ToString() == "1";
			return true;
		}
	}
}
