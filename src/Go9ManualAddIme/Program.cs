/*
 * Command-line tool that reads its first argument as a CommandArgv and runs one task. The tasks
 * are deploying or deleting profile data, writing or removing RunOnce values in loaded profile
 * hives, and setting ACLs or moving virtualized files through UserAccessControl. With no
 * recognized switch it registers the Going9 IME layout and opens MainForm. Tasks that need
 * administrator rights relaunch the program with the same arguments plus /StopCreateProcess, and
 * the current process ends. RunOnce work mounts each profile file that WindowsProfileHandler
 * supplies under HKU\Going9Hive, edits it and unmounts it, so that mount name is reused one
 * profile at a time.
 */
using System;
using System.Windows.Forms;
using CSharpShareCode;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using System.Diagnostics;


namespace Go9ManualAddIme
{
    class Program
    {
        /// <summary>
        /// The layout is named by the same eight-digit string that GetAsianImeKeyboardLayout
        /// returns; the returned handle is not read.
        /// </summary>
        [DllImport("user32", EntryPoint = "LoadKeyboardLayout")]
        static extern uint LoadKeyboardLayout(
             string pwszKLID,   // input locale identifier
             uint Flags      // input locale identifier options
             );

        /// <summary>
        /// Win32 flag that has LoadKeyboardLayout move an already loaded layout to the front of the
        /// layout list, which makes it the active one.
        /// </summary>
        const int KLF_REORDER = 0x00000008;

        /// <summary>
        /// Each member other than None comes from exactly one switch in GetCommandArgv. None means
        /// a missing or unknown argument, and it reaches Main's default branch, as
        /// StopCreateProcess does in first position.
        /// </summary>
        enum CommandArgv 
        {
            None = 0,
            RegGoing9Hive = 1,
            UnRegGoing9Hive = 2,
            ReorderOnly = 3,
            StopCreateProcess = 4,
            CleanVirtualStoreRegInfo = 5,
            RestoreVirtualStoreRegInfo = 6,
            SetACL_DB = 7,
            SetACL_RegInfo = 8,
            SetACL_UserProfiles = 9,
            DeployRunOnce_ReorderOnly = 10,
            DeployRunOnce_Profiles = 11,
            UnDeployRunOnce_ReorderOnly = 12,
            UnDeployRunOnce_Profiles = 13,
            DeployProfiles = 14,
            CopyDeployData = 15,
            DeleteDeployData = 16,
            DeleteProfiles = 17,
            DeployProfilesSilentMode = 18,
        };

        /// <summary>
        /// GetCommandArgvData sets the field to an empty string when the argument is missing.
        /// </summary>
        internal struct CommandArgvData 
        {
            public string ArgvData;
        }

        [STAThread]
        static void Main(string[] argv)
        {
            // Only two arguments are read. The first picks the task, and the second matters only
            // as the /StopCreateProcess marker checked by RunAdminMode; /CopyDeployData reads its
            // raw text separately.
            CommandArgv cmd = GetCommandArgv(argv, 0);
            CommandArgv cmdSec = GetCommandArgv(argv, 1);
            switch (cmd)
            {
                case CommandArgv.DeployProfiles:
                    new GoingDeployHandler().DeployProfile();
                    SetGoingQuickKey();
                    break;
                // This is the same deployment as /DeployProfiles, but it skips SetGoingQuickKey
                // and its message boxes. Its switch text is /DeployProfiles_SilentMode.
                case CommandArgv.DeployProfilesSilentMode:
                    Trace.WriteLine("G9MAI [Switch] DeployProfilesSilentMode");
                    new GoingDeployHandler().DeployProfile();
                    break;
                case CommandArgv.CopyDeployData:
                    // The second argument is passed as it is; without one, CopyDeployData gets an
                    // empty string.
                    new GoingDeployHandler().CopyDeployData(GetCommandArgvData(argv, 1));
                    break;
                case CommandArgv.DeleteDeployData:
                    new GoingDeployHandler().DeleteDeployData();
                    break;
                case CommandArgv.DeleteProfiles:
                    new GoingDeployHandler().DeleteProfile();
                    break;
                case CommandArgv.RegGoing9Hive:
                case CommandArgv.UnRegGoing9Hive:
                    // If the process is not elevated, RunAdminMode has already started a relaunch
                    // where needed, and this process ends without doing the work.
                    if (!RunAdminMode(cmdSec, argv))
                    {
                        return;
                    }
                    // One method both writes and deletes the value, choosing by cmd.
                    RegGoing9HiveProcess(cmd);
                    break;
                case CommandArgv.DeployRunOnce_ReorderOnly:
                    {
                        string AppDir = Go9.GetGoing9InstallDir();
                        // The run-once value is the quoted install path plus a switch, so a space
                        // in the install directory does not split the command that runs at logon.
                        DeployRunOnceAPP_ForAllUser_DefaultUser(cmd, "\"" + AppDir + "\\Go9ManualAddIme.exe\" /ReorderOnly");
                    }
                    break;
                case CommandArgv.DeployRunOnce_Profiles:
                    {
                        string AppDir = Go9.GetGoing9InstallDir();
                        DeployRunOnceAPP_ForAllUser_DefaultUser(cmd, "\"" + AppDir + "\\Go9ManualAddIme.exe\" /DeployProfiles");
                    }
                    break;
                case CommandArgv.UnDeployRunOnce_ReorderOnly:
                case CommandArgv.UnDeployRunOnce_Profiles:
                    // Removal modes need no command text, because the handler only deletes their
                    // value.
                    DeployRunOnceAPP_ForAllUser_DefaultUser(cmd, "");
                    break;
                case CommandArgv.CleanVirtualStoreRegInfo:
                case CommandArgv.RestoreVirtualStoreRegInfo:
                    // These two modes skip the administrator check; they act on folders under the
                    // current user's profile.
                    UserAccessControlProcess(cmd);
                    break;
                case CommandArgv.SetACL_DB:
                case CommandArgv.SetACL_RegInfo:
                case CommandArgv.SetACL_UserProfiles:
                    if (!RunAdminMode(cmdSec, argv))
                    {
                        return;
                    }
                    UserAccessControlProcess(cmd);
                    break;
                // Reached with no argument, an unknown one, /ReorderOnly, or /StopCreateProcess in
                // first place.
                default:
                    SetGoingQuickKey();
                    // /ReorderOnly ends after the layout is registered and reordered, with no
                    // folder creation and no window.
                    if (cmd == CommandArgv.ReorderOnly)
                    {
                        break;
                    }

                    // A failure to create the folder is ignored; the preferences call and the main
                    // window still run.
                    try
                    {
                        if (!System.IO.Directory.Exists(Go9.GetAppDataGoing32Dir()))
                        {
                            System.IO.Directory.CreateDirectory(Go9.GetAppDataGoing32Dir());
                        }
                    }
                    catch (Exception )
                    {
                    }
                    
                    CSharpShareCode.ExternalApplication.CallPreferencesAP(true ,true);

                    // Both settings must be made before the first window is created.
                    // Application.Run then blocks until MainForm closes.
                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);
                    Application.Run(new MainForm());
                    break;
            }
        }

        /// <summary>
        /// Returns true only in an elevated process. Otherwise it returns false, and first
        /// relaunches the program with the same arguments plus /StopCreateProcess, unless the
        /// second argument already is that marker. A relaunched copy that is still not elevated
        /// therefore stops instead of looping. For example, an unelevated "/SetACL_DB" starts
        /// "/SetACL_DB /StopCreateProcess".
        /// </summary>
        static private bool RunAdminMode(CommandArgv cmdSec, string[] argv)
        {
            if (!Go9.IsAdministrator())
            {
                if (cmdSec != CommandArgv.StopCreateProcess)
                {
                    ExternalApplication.CallGo9ManualAddImeAP(ConvertToArgumentsLine(argv) + " /StopCreateProcess", false, true);                                      
                }
                return false;
            }  
            return true;
        }

        /// <summary>
        /// Returns argv[index], or an empty string when argv has index or fewer entries; for index
        /// 1, an argv of length 1 gives an empty string.
        /// </summary>
        static private CommandArgvData GetCommandArgvData(string[] argv, int index)
        {
            CommandArgvData argvData;
            argvData.ArgvData = "";

            if (argv.Length < (index + 1))
            {
                return argvData;
            }
            argvData.ArgvData = argv[index];
            return argvData;
        }

        /// <summary>
        /// Comparison is exact and case-sensitive, so "/reorderonly" maps to None, just as a
        /// missing argument does.
        /// </summary>
        static private CommandArgv GetCommandArgv(string[] argv, int index)
        {
            if (argv.Length < (index + 1))
            {
                return CommandArgv.None;
            }

            switch (argv[index])
            {
                case "/RegGoing9Hive":
                    return CommandArgv.RegGoing9Hive;
                case "/UnRegGoing9Hive":
                    return CommandArgv.UnRegGoing9Hive;
                case "/ReorderOnly":
                    return CommandArgv.ReorderOnly;           
                case "/CleanVirtualStoreRegInfo":
                    return CommandArgv.CleanVirtualStoreRegInfo;  
                case "/RestoreVirtualStoreRegInfo":
                    return CommandArgv.RestoreVirtualStoreRegInfo;  
                case "/SetACL_DB":
                    return CommandArgv.SetACL_DB;
                case "/SetACL_RegInfo":
                    return CommandArgv.SetACL_RegInfo;
                case "/SetACL_UserProfiles":
                    return CommandArgv.SetACL_UserProfiles;
                case "/StopCreateProcess":
                    return CommandArgv.StopCreateProcess;
                case "/DeployRunOnce_ReorderOnly":
                    return CommandArgv.DeployRunOnce_ReorderOnly;
                case "/DeployRunOnce_Profiles":
                    return CommandArgv.DeployRunOnce_Profiles;
                case "/UnDeployRunOnce_ReorderOnly":
                    return CommandArgv.UnDeployRunOnce_ReorderOnly;
                case "/UnDeployRunOnce_Profiles":
                    return CommandArgv.UnDeployRunOnce_Profiles;
                case "/DeployProfiles":
                    return CommandArgv.DeployProfiles;
                case "/CopyDeployData":
                    return CommandArgv.CopyDeployData;
                case "/DeleteDeployData":
                    return CommandArgv.DeleteDeployData;
                case "/DeleteProfiles":
                    return CommandArgv.DeleteProfiles;
                case "/DeployProfiles_SilentMode":
                    return CommandArgv.DeployProfilesSilentMode;                      
                default:
                    return CommandArgv.None;                                    
            }      
        }
        
        /// <summary>
        /// Joins the arguments with single spaces and adds no quotes; {"/SetACL_DB"} becomes
        /// "/SetACL_DB", and an empty argv gives an empty string.
        /// </summary>
        static private string ConvertToArgumentsLine(string[] argv)
        {
            System.Text.StringBuilder argumentsLine = new System.Text.StringBuilder();
            foreach (string argument in argv)
            {
                if (argumentsLine.Length > 0)
                {
                    argumentsLine.Append(" ");
                }
                argumentsLine.Append(argument);
            }  
            return argumentsLine.ToString();
        }

        /// <summary>
        /// Makes the Going9 IME a loaded layout for the current user. It looks up the layout
        /// string, adds it to HKCU Keyboard Layout\Preload when no value there holds it, loads it
        /// with KLF_REORDER and sets Ctrl+Shift+0. The load and the hotkey step run even when
        /// Preload already had the layout, so a repeat run still moves the layout to the front. A
        /// lookup or write failure shows a message and skips the later steps.
        /// </summary>
        static private void SetGoingQuickKey()
        {
            byte[] Keyboardlayout = new byte[4];
            string ImeStringLayout = "00000000";
            bool HasIguanaInPreload = false;
            Keyboardlayout[0] = 0;Keyboardlayout[1] = 0;Keyboardlayout[2] = 0;Keyboardlayout[3] = 0;

            Go9Hotkey Go9H = new Go9Hotkey();
            // Fills ImeStringLayout and Keyboardlayout for the IME file; on failure, no registry
            // or hotkey step runs.
            if (!Go9H.GetAsianImeKeyboardLayout("GOING9.IME", ref ImeStringLayout, ref Keyboardlayout))
            {
                MessageBox.Show("請您先安裝" + versionTitle() + "，再執行本程式!", versionTitle() + "啟動設定");
                return;
            }

            // Opened writable so that a new value can be added. Preload holds the numbered list of
            // layouts loaded at logon.
            using (RegistryKey PreloadKey = Registry.CurrentUser.OpenSubKey("Keyboard Layout\\Preload", true))
            {
                foreach (string valueName in PreloadKey.GetValueNames())
                {
                    string ImeString = System.Convert.ToString(PreloadKey.GetValue(valueName));
                    // The string compare is exact, so a value that differs only in letter case
                    // counts as absent and another entry is added.
                    if (ImeString == ImeStringLayout)
                    {
                        HasIguanaInPreload = true;
                        break;
                    }
                }

                //還沒有輸入法，把它加進去
                if (!HasIguanaInPreload)
                {
                    try
                    {
                        int ValueCount = PreloadKey.ValueCount;
                        // The new value takes the first free number after count. With values 1, 2
                        // and 3 present it writes "4"; a gap in the numbering overwrites nothing.
                        while (PreloadKey.GetValue(System.Convert.ToString(++ValueCount)) != null) { }
                        PreloadKey.SetValue(System.Convert.ToString(ValueCount), ImeStringLayout);

                    }
                    catch (System.Exception ex)
                    {
                        // After a failed write the layout is neither loaded nor given a hotkey.
                        MessageBox.Show(ex.Message);
                        Go9H = null;
                        return;

                    }
                }
                // 載入 keyboard layout
                LoadKeyboardLayout(ImeStringLayout, KLF_REORDER);
                // 設定快速鍵, 此次安裝要有的, 一律設定!!
                if (!Go9H.SetHotkey_CtrlShift0())
                {
                    // Only a hotkey failure reaches this message; the layout stays added and
                    // loaded.
                    MessageBox.Show("很抱歉，目前無法將" + versionTitle() + "快速鍵設為Ctrl+Shift+0，請您手動設定！", versionTitle() + "啟動設定");
                    Go9H = null;
                }
            }
            Go9H = null;

        }

        /// <summary>
        /// Dispatches the five UserAccessControl modes, and any other mode does nothing. Each call
        /// builds a new UserAccessControl, whose constructor resolves the profile and ProgramData
        /// paths again.
        /// </summary>
        static private void UserAccessControlProcess(CommandArgv regMode)
        {
            UserAccessControl uac = new UserAccessControl();
            switch (regMode)
            {
                case CommandArgv.CleanVirtualStoreRegInfo:
                    {
                        uac.CleanRegInfoVirtualizedFile();
                    }
                    break;
                case CommandArgv.RestoreVirtualStoreRegInfo:
                    {
                        uac.RestoreRegInfoVirtualizedFile();
                    }
                    break;
                case CommandArgv.SetACL_DB:
                    {
                        uac.SetACL_DBFiles();
                    }
                    break;
                case CommandArgv.SetACL_RegInfo:
                    {
                        uac.SetACL_RegInfoFiles();
                    }
                    break;
                case CommandArgv.SetACL_UserProfiles:
                    {
                        uac.SetACL_UserProfiles();
                    }
                    break;
            }            
        }

        /// <summary>
        /// For RegGoing9Hive the RunOnce command is the quoted executable path with no switch, so
        /// the next logon starts the program in Main's default branch. For UnRegGoing9Hive the text
        /// goes unused, because the value is only deleted.
        /// </summary>
        static private void RegGoing9HiveProcess(CommandArgv regMode)
        {
            string AppDir = Go9.GetGoing9InstallDir();
            WindowsProfileHandler<CommandArgv> profileHandler = new WindowsProfileHandler<CommandArgv>();
            profileHandler.FindProfile(WindowsProfileHandler<CommandArgv>.SearchType.Both, SetRegistryRunOnceHandler, regMode, "\"" + AppDir + "\\Go9ManualAddIme.exe\"");   
        }

        /// <summary>
        /// The mode and command text are passed through FindProfile to SetRegistryRunOnceHandler
        /// unchanged; removal modes pass an empty command.
        /// </summary>
        static private void DeployRunOnceAPP_ForAllUser_DefaultUser(CommandArgv regMode, string executeApp)
        {
            WindowsProfileHandler<CommandArgv> profileHandler = new WindowsProfileHandler<CommandArgv>();
            profileHandler.FindProfile(WindowsProfileHandler<CommandArgv>.SearchType.Both, SetRegistryRunOnceHandler, regMode, executeApp);            
        }

        /// <summary>
        /// Called for each profile file that FindProfile supplies. It mounts the file under
        /// HKU\Going9Hive, sets or deletes one RunOnce value there according to regMode, and
        /// unmounts the file again. The mount name is fixed, so any mount still present from an
        /// earlier call is unloaded first, and the result of that unload is not checked.
        /// </summary>
        static private void SetRegistryRunOnceHandler(string profileFilePath, CommandArgv regMode, string executeApp)
        {
            // Relative to HKEY_USERS, so this names a real key only while the hive is mounted.
            string KeyPath = "Going9Hive\\Software\\Microsoft\\Windows\\CurrentVersion\\RunOnce";
            string Args;

            //先卸掉預設的user or all user Hive
            using (RegistryKey ManualHiveKey_user = Registry.Users.OpenSubKey("Going9Hive"))
            {
                if (ManualHiveKey_user != null)
                {
                    Args = " UNLOAD " + "HKU\\Going9Hive";
                    ExternalApplication.CallOS_RegAp(Args);
                }
            }

            //載入新的user or all user Hive                 
            Args = " LOAD " + "HKU\\Going9Hive" + " \"" + profileFilePath + "\"";
            // A failed load ends the work for this profile, with nothing written and nothing to
            // unload.
            if (!ExternalApplication.CallOS_RegAp(Args))
            {
                return;
            }

            RegistryKey userRunOnceKey = null;
            try
            {
                //開啟新的user or all user Hive,寫入登錄檔
                using (userRunOnceKey = Registry.Users.OpenSubKey("Going9Hive" + "\\Software\\Microsoft\\Windows\\CurrentVersion\\"))
                using (RegistryKey runOnceKey = Registry.Users.OpenSubKey("Going9Hive" + "\\Software\\Microsoft\\Windows\\CurrentVersion\\"))
                {
                    // The read-only CurrentVersion key only shows that the mounted hive has that
                    // path. It is closed before the writable RunOnce key is opened, and the
                    // RunOnce key is created when absent.
                    if (runOnceKey != null)
                    {
                        runOnceKey.Close();
                        userRunOnceKey = Registry.Users.OpenSubKey(KeyPath, true);
                        if (userRunOnceKey == null)
                        {
                            // CreateSubKey builds any missing keys along the path and returns a
                            // writable key.
                            userRunOnceKey = Registry.Users.CreateSubKey(KeyPath);
                        }
                    }
                    else
                    {
                        // Without CurrentVersion nothing is written. This return sits inside try,
                        // so finally runs an unload again after this one.
                        Args = " UNLOAD " + "HKU\\Going9Hive";
                        ExternalApplication.CallOS_RegAp(Args);
                        return;
                    }

                    // Each mode has its own value name, so the plain registration and the two
                    // deployment entries can exist in the same RunOnce key together. DeleteValue
                    // with false does not throw when the value is missing.
                    switch (regMode)
                    {
                        case CommandArgv.RegGoing9Hive:
                            userRunOnceKey.SetValue("Going9", executeApp, RegistryValueKind.String);
                            break;
                        case CommandArgv.DeployRunOnce_ReorderOnly:
                            userRunOnceKey.SetValue("Going9DeployReorderOnly", executeApp, RegistryValueKind.String);
                            break;
                        case CommandArgv.DeployRunOnce_Profiles:
                            userRunOnceKey.SetValue("Going9DeployProfiles", executeApp, RegistryValueKind.String);
                            break;
                        case CommandArgv.UnRegGoing9Hive:
                            userRunOnceKey.DeleteValue("Going9", false);
                            break;
                        case CommandArgv.UnDeployRunOnce_ReorderOnly:
                            userRunOnceKey.DeleteValue("Going9DeployReorderOnly", false);
                            break;
                        case CommandArgv.UnDeployRunOnce_Profiles:
                            userRunOnceKey.DeleteValue("Going9DeployProfiles", false);
                            break;
                    }
                    userRunOnceKey.Close();
                }
            }
            catch (System.Exception )
            {
                // Registry errors end the edit silently; finally still unloads the hive.
                return;
            }
            finally
            {
                // The writable RunOnce key is closed even when a write throws, so the hive unloads.
                if (userRunOnceKey != null) userRunOnceKey.Close();
                //卸掉新載入的user or all user Hive
                Args = " UNLOAD " + "HKU\\Going9Hive";
                // Unloading releases the profile file, which stays in use while it is loaded as a
                // hive.
                ExternalApplication.CallOS_RegAp(Args);
            }
        }

        /// <summary>
        /// Reads the title from the shared policy on each call; it is used only in message box
        /// text.
        /// </summary>
        static private string versionTitle()
        {
            return PolicyLibrary.instance().getVersionTitle;
        }
    }
}
