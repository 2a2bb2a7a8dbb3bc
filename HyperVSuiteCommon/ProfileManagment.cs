using System;
using System.Collections.Generic;
using System.Data;
using System.IO;

namespace Hyper_V_Suite_Common
{
	// The saved connection profiles (user name and password) in Settings\ProfileDetails.xml,
	// table "Profile Details" with the columns UserName and Password.
	public static class ProfileManagment
	{
		private static DataTable ReadProfiles()
		{
			string folder = "Settings";
			string path = Path.Combine(mGlob.CurrentPath(ref folder, true), mGlob.PROFILE_SETTINGS);
			var dataSet = new DataSet("Profiles");
			if (File.Exists(path))
			{
				dataSet.ReadXml(path);
			}
			return dataSet.Tables.Contains("Profile Details") ? dataSet.Tables["Profile Details"] : null;
		}

		public static List<string> GetProfiles()
		{
			var profiles = new List<string>();
			DataTable table = ReadProfiles();
			if (table != null)
			{
				foreach (DataRow row in table.Rows)
				{
					profiles.Add(row["UserName"].ToString());
				}
			}
			return profiles;
		}

		// An unknown profile gives an empty password.
		public static string GetPasswordForProfile(string profileName)
		{
			DataTable table = ReadProfiles();
			if (table != null)
			{
				foreach (DataRow row in table.Rows)
				{
					if (string.Equals(row["UserName"].ToString(), profileName, StringComparison.OrdinalIgnoreCase))
					{
						return row["Password"].ToString();
					}
				}
			}
			return string.Empty;
		}
	}
}
