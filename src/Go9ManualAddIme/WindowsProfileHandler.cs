using System;
using System.IO;
using Microsoft.Win32;

namespace Go9ManualAddIme
{
    /// <summary>
    /// Finds the profile hive files (NTUSER.DAT) of the machine's profiles, as Windows lists them
    /// in HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\ProfileList: one subkey per account
    /// with its folder in ProfileImagePath, and the new-user template's folder in the value
    /// Default.
    /// </summary>
    class WindowsProfileHandler<T>
    {
        [Flags]
        public enum SearchType
        {
            /// <summary>
            /// Every account's profile (the subkeys of ProfileList).
            /// </summary>
            AllUser = 1,
            /// <summary>
            /// The profile that new accounts are copied from (ProfileList's Default).
            /// </summary>
            DefaultUser = 2,
            Both = AllUser | DefaultUser,
        }

        /// <summary>
        /// Calls callback(hive file path, data, executeApp) once for each hive file that exists.
        /// Profiles without a hive file are skipped.
        /// </summary>
        public void FindProfile(SearchType searchType, Action<string, T, string> callback, T data, string executeApp)
        {
            using (RegistryKey profileList = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Windows NT\\CurrentVersion\\ProfileList"))
            {
                if (profileList == null)
                {
                    return;
                }
                if ((searchType & SearchType.AllUser) != 0)
                {
                    foreach (string sid in profileList.GetSubKeyNames())
                    {
                        using (RegistryKey profile = profileList.OpenSubKey(sid))
                        {
                            CallIfHiveExists(Convert.ToString(profile.GetValue("ProfileImagePath")), callback, data, executeApp);
                        }
                    }
                }
                if ((searchType & SearchType.DefaultUser) != 0)
                {
                    CallIfHiveExists(Convert.ToString(profileList.GetValue("Default")), callback, data, executeApp);
                }
            }
        }

        private static void CallIfHiveExists(string profileFolder, Action<string, T, string> callback, T data, string executeApp)
        {
            string hiveFile = profileFolder + "\\NTUSER.DAT";
            if (profileFolder.Length > 0 && File.Exists(hiveFile))
            {
                callback(hiveFile, data, executeApp);
            }
        }
    }
}
