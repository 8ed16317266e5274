/*
 * Handles per-user virtualized copies of three Going9 data files and sets access rights on Going9
 * folders, acting only on Windows 6.0 and 6.1. The constructor resolves the user profile and
 * ProgramData folders once and builds every virtual-store path from them.
 * CleanRegInfoVirtualizedFile moves the files out of each virtualized folder into one shared
 * backup folder under fixed backup names. RestoreRegInfoVirtualizedFile copies those backups back
 * to each folder and finally moves them into the Going9 virtual-store folder, which uses them up.
 * The SetACL methods append the icacls argument tails held in fields to quoted paths.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using Microsoft.Win32;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using CSharpShareCode;

namespace Go9ManualAddIme
{
    class UserAccessControl
    {
        /// <summary>
        /// Fills the given buffer with a special folder path; fCreate false leaves a missing folder
        /// uncreated. The constructor does not read the bool result.
        /// </summary>
        [DllImport("shell32.dll")]
        static extern bool SHGetSpecialFolderPath(IntPtr hwndOwner,
           [Out] StringBuilder lpszPath, int nFolder, bool fCreate);

        /// <summary>
        /// Shell folder ids: 0x28 is the user profile folder and 0x23 is the all-users application
        /// data folder (ProgramData).
        /// </summary>
        private const int CSIDL_PROFILE = 0x0028;
        private const int CSIDL_COMMON_APPDATA = 0x0023;
        // SHGetSpecialFolderPath writes up to MAX_PATH characters into the buffer it is given.
        private const int MAX_PATH = 260;

        /// <summary>
        /// Buffers sized to MAX_PATH, which the constructor hands to SHGetSpecialFolderPath and
        /// reads right afterwards.
        /// </summary>
        private StringBuilder m_profileFolder;
        private StringBuilder m_programDataFolder;
        /// <summary>
        /// Shared backup folder, one level above m_virtualStoreGoing9Folder. Backups from every
        /// source folder land here under one fixed name per file, so each new move replaces the
        /// backup taken before it.
        /// </summary>
        private string m_virtualStoreBackFolder;
        private string m_virtualStoreFolder;
        private string m_virtualStoreGoing9Folder;
        /// <summary>
        /// The m_replaceTag text marks where a drive letter goes; Clean and Restore substitute each
        /// fixed drive's letter.
        /// </summary>
        private string m_virtualizedDriveFolderTemplate;
        private string m_virtualizedAppDataFolder;

        /// <summary>
        /// Data file names in a source folder. The three *Bak names below are their names in the
        /// backup folder, paired in the same order.
        /// </summary>
        private string m_swfInstaller = "SwfInstaller.dat";
        private string m_winRegswfinfo = "winregswfinfo.dat";
        private string m_dotnetData = "dotnet.dat";

        private string m_swfInstallerBak = "SwfInstBak.dat";
        private string m_winRegswfinfoBak = "winregBak.dat";
        private string m_dotnetDataBak = "dotnetBak.dat";
        private string m_replaceTag = "%replace%";

        /// <summary>
        /// icacls tail: /c continues past errors, /q suppresses success messages, and (M) grants
        /// modify rights to Users.
        /// </summary>
        private string m_iCaclsArgv = " /c /q /grant Users:(M)";
        /// <summary>
        /// /grant:r replaces the existing Users entry instead of adding to it, and (OI)(CI)F makes
        /// full control inherit to files and subfolders.
        /// </summary>
        private string m_iCaclsArgvOICI_F = " /grant:r Users:(OI)(CI)F";
        /// <summary>
        /// /reset replaces explicit entries with inherited ones, and /T applies this through the
        /// whole tree.
        /// </summary>
        private string m_iCaclsArgvReset = " /reset /T";
        /// <summary>
        /// Marks the target low integrity, so low-integrity processes may write there.
        /// </summary>
        private string m_setintegritylevel = " /setintegritylevel low";

        public UserAccessControl()
        {
            m_profileFolder = new StringBuilder(MAX_PATH);
            m_programDataFolder = new StringBuilder(MAX_PATH);

            SHGetSpecialFolderPath(IntPtr.Zero, m_profileFolder, CSIDL_PROFILE, false);
            SHGetSpecialFolderPath(IntPtr.Zero, m_programDataFolder, CSIDL_COMMON_APPDATA, false);

            m_virtualStoreFolder = m_profileFolder.ToString() + "\\AppData\\Local\\VirtualStore\\ProgramData";
            m_virtualStoreGoing9Folder = m_profileFolder.ToString() + "\\AppData\\Local\\VirtualStore\\ProgramData\\Contoso Labs\\Going9";

            m_virtualizedDriveFolderTemplate = m_profileFolder.ToString() + "\\AppData\\Local\\Microsoft\\Windows\\Temporary Internet Files\\Virtualized\\" + m_replaceTag + "\\ProgramData\\Contoso Labs\\Going9\\";
            // The colon is dropped to make the AppData path relative: a path D:\x\y is appended as
            // D\x\y, the same per-drive layout the drive template uses.
            m_virtualizedAppDataFolder = m_profileFolder.ToString() + "\\AppData\\Local\\Microsoft\\Windows\\Temporary Internet Files\\Virtualized\\" + Go9.GetAppDataGoing32Dir().Replace(":\\", "\\");

            m_virtualStoreBackFolder = m_profileFolder.ToString() + "\\AppData\\Local\\VirtualStore\\ProgramData\\Contoso Labs\\";
        }

        /// <summary>
        /// True only when the OS major version is 6 and the minor version is 0 or 1. Any other
        /// version, older or newer, makes the five public methods that check it return at once;
        /// MoveBackVirtualizedFile does not check it.
        /// </summary>
        private bool isUserAccessControlSupport()
        {
            int majorVersion = System.Environment.OSVersion.Version.Major;
            int minorVersion = System.Environment.OSVersion.Version.Minor;

            if (majorVersion == 6)
            {
                if (minorVersion == 0 || minorVersion == 1)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Grants Users modify rights on three module folders and their data files, with one icacls
        /// call per path. Return values are not read, so each call runs whatever happened to the
        /// ones before it.
        /// </summary>
        public void SetACL_DBFiles()
        {
            if (!isUserAccessControlSupport())
            {
                return;
            }

            string modulePathOVIMSearch = Go9.GetGoing9InstallDir() + "\\Modules\\OVIMSearchTyping";
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMSearch + "\""+ m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMSearch + "\\cmuptables" + "\""+ m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMSearch + "\\DictEn.db" + "\"" + m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMSearch + "\\en_US.aff" + "\"" + m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMSearch + "\\en_US.dic" + "\""+ m_iCaclsArgv);
                      
            string modulePathOVIMTobacco = Go9.GetGoing9InstallDir() + "\\Modules\\OVIMTobacco";
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMTobacco +"\""+ m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMTobacco + "\\DictZH.db" +"\""+ m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMTobacco + "\\imtables.db"+"\""+ m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMTobacco + "\\tsi.db" +"\""+ m_iCaclsArgv);

            string modulePathOVIMEnglish = Go9.GetGoing9InstallDir() + "\\Modules\\OVIMEnglish";
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMEnglish + "\""+ m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + modulePathOVIMEnglish + "\\DictEn.db" + "\""+ m_iCaclsArgv);
        }

        /// <summary>
        /// A directory is made first so that the ProgramData Going9 folder exists for its grant;
        /// the two data files are granted by path but never created here.
        /// </summary>
        public void SetACL_RegInfoFiles()
        {
            if (!isUserAccessControlSupport())
            {
                return;
            }

            string SwfInstallerPath = m_programDataFolder.ToString() + "\\Contoso Labs\\Going9";
            ExternalApplication.CallOS_MkDirAp("\"" + SwfInstallerPath + "\"");
            ExternalApplication.CallOS_iCaclsAp("\"" + SwfInstallerPath + "\""+ m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + SwfInstallerPath + "\\SwfInstaller.dat"+ "\""+ m_iCaclsArgv);
            ExternalApplication.CallOS_iCaclsAp("\"" + SwfInstallerPath + "\\winregswfinfo.dat"+ "\""+ m_iCaclsArgv);
        }

        /// <summary>
        /// Creates the AppData folder when needed, ignoring errors, then runs the three icacls
        /// passes on it.
        /// </summary>
        public void SetACL_UserProfiles()
        {
            if (!isUserAccessControlSupport())
            {
                return;
            }

            try
            {
                if (!Directory.Exists(Go9.GetAppDataGoing32Dir()))
                {
                    Directory.CreateDirectory(Go9.GetAppDataGoing32Dir());
                }
            }
            catch (Exception)
            {
            }
                        
            // Order matters. First the inherited ACLs are reset recursively, then Users get
            // inheritable full control, then the integrity level is lowered. The path is quoted.
            ExternalApplication.CallOS_iCaclsAp("\"" + Go9.GetAppDataGoing32Dir() + "\"" + m_iCaclsArgvReset);
            ExternalApplication.CallOS_iCaclsAp("\"" + Go9.GetAppDataGoing32Dir() + "\"" + m_iCaclsArgvOICI_F);
            ExternalApplication.CallOS_iCaclsAp("\"" + Go9.GetAppDataGoing32Dir() + "\"" + m_setintegritylevel);
            
        }
        /// <summary>
        /// Deletes the virtualized AppData tree. It then moves the data files out of the
        /// VirtualStore ProgramData folder, the Going9 folder below it, and each fixed drive's
        /// virtualized folder, in that order. Each file has one backup name, so a copy found in a
        /// later folder replaces the backup of an earlier one. An exception from any move is
        /// swallowed and skips every folder after it.
        /// </summary>
        public void CleanRegInfoVirtualizedFile()
        {
            if (!isUserAccessControlSupport())
            {
                return;
            }

            try
            {
                if (Directory.Exists(m_virtualizedAppDataFolder))
                {
                    Directory.Delete(m_virtualizedAppDataFolder, true);
                }
            }
            catch (Exception )
            {
            }

            try
            {
                MoveVirtualizedFile(m_virtualStoreFolder);
                MoveVirtualizedFile(m_virtualStoreGoing9Folder);

                foreach (DriveInfo dr in DriveInfo.GetDrives())
                {
                    // CD-ROM, network, removable and unknown drives are skipped; fixed drives, RAM
                    // disks and drives without a root directory are processed.
                    if (
                        dr.DriveType == DriveType.CDRom || 
                        dr.DriveType == DriveType.Network || 
                        dr.DriveType == DriveType.Removable || 
                        dr.DriveType == DriveType.Unknown
                        )
                    {
                        continue;
                    }

                    // A drive name of "C:\" becomes "C", so the template yields
                    // ...\Virtualized\C\ProgramData\... for that drive.
                    string driveLetter = dr.Name.Replace(":\\", "");
                    MoveVirtualizedFile(m_virtualizedDriveFolderTemplate.Replace(m_replaceTag, driveLetter));
                }
            }
            catch (Exception )
            {
            }

        }

        /// <summary>
        /// Copies the backups into the VirtualStore ProgramData folder and into each existing
        /// fixed-drive virtualized folder, then moves them into the Going9 virtual-store folder.
        /// The move must come last, because afterwards no backup remains to copy. An exception
        /// stops the remaining targets, and the backups stay in place when the final move is not
        /// reached.
        /// </summary>
        public void RestoreRegInfoVirtualizedFile()
        {
            if (!isUserAccessControlSupport())
            {
                return;
            }

            try
            {
                MoveBackVirtualizedFile(m_virtualStoreFolder, false);

                foreach (DriveInfo dr in DriveInfo.GetDrives())
                {
                    if (
                        dr.DriveType == DriveType.CDRom ||
                        dr.DriveType == DriveType.Network ||
                        dr.DriveType == DriveType.Removable ||
                        dr.DriveType == DriveType.Unknown
                        )
                    {
                        continue;
                    }

                    string driveLetter = dr.Name.Replace(":\\", "");
                    string driveFolder = m_virtualizedDriveFolderTemplate.Replace(m_replaceTag, driveLetter);
                    // A drive without a virtualized folder has nothing to restore and is skipped.
                    if (Directory.Exists(driveFolder))
                    {
                        MoveBackVirtualizedFile(driveFolder, false);
                    }
                }

                MoveBackVirtualizedFile(m_virtualStoreGoing9Folder, true);

            }
            catch (Exception )
            {
            }
        }

        /// <summary>
        /// When the folder exists, moves each data file that is present to its backup name. An
        /// older backup is deleted first because MoveTo does not overwrite. New FileInfo objects
        /// then check the source, and a leftover data file raises an exception that the callers
        /// catch. A missing folder is left alone.
        /// </summary>
        private void MoveVirtualizedFile(string regfileFolder)
        {
            DirectoryInfo regfileDir = new DirectoryInfo(regfileFolder);
            DirectoryInfo vsDir = new DirectoryInfo(m_virtualStoreBackFolder);
            
            if (regfileDir.Exists)
            {
                FileInfo regfileSwfInstaller = new FileInfo(Path.Combine(regfileDir.FullName, m_swfInstaller));
                FileInfo regfileWinRegswfinfo = new FileInfo(Path.Combine(regfileDir.FullName, m_winRegswfinfo));
                FileInfo regfileDotnetData = new FileInfo(Path.Combine(regfileDir.FullName, m_dotnetData));

                if (regfileSwfInstaller.Exists)
                {
                    DelFile(Path.Combine(vsDir.FullName, m_swfInstallerBak));
                    regfileSwfInstaller.MoveTo(Path.Combine(vsDir.FullName, m_swfInstallerBak));
                }
                // Refresh drops the cached file state, so the next Exists check sees the move just
                // done.
                regfileSwfInstaller.Refresh(); regfileWinRegswfinfo.Refresh(); regfileDotnetData.Refresh();

                if (regfileWinRegswfinfo.Exists)
                {
                    DelFile(Path.Combine(vsDir.FullName, m_winRegswfinfoBak));
                    regfileWinRegswfinfo.MoveTo(Path.Combine(vsDir.FullName, m_winRegswfinfoBak));
                }
                regfileSwfInstaller.Refresh(); regfileWinRegswfinfo.Refresh(); regfileDotnetData.Refresh();
                

                if (regfileDotnetData.Exists)
                {
                    DelFile(Path.Combine(vsDir.FullName, m_dotnetDataBak));
                    regfileDotnetData.MoveTo(Path.Combine(vsDir.FullName, m_dotnetDataBak));
                }
                regfileSwfInstaller.Refresh(); regfileWinRegswfinfo.Refresh(); regfileDotnetData.Refresh();

                regfileSwfInstaller = null; regfileWinRegswfinfo = null; regfileDotnetData = null;

                regfileSwfInstaller = new FileInfo(Path.Combine(regfileDir.FullName, m_swfInstaller));
                regfileWinRegswfinfo = new FileInfo(Path.Combine(regfileDir.FullName, m_winRegswfinfo));
                regfileDotnetData = new FileInfo(Path.Combine(regfileDir.FullName, m_dotnetData));

                // Any data file still in the source after the moves stops the caller's remaining
                // folders.
                if (regfileSwfInstaller.Exists || regfileWinRegswfinfo.Exists || regfileDotnetData.Exists)
                {
                    throw new Exception("嘗試修正失敗!!");
                }

                regfileSwfInstaller = null; regfileWinRegswfinfo = null; regfileDotnetData = null;
            }
        }

        /// <summary>
        /// Puts each existing backup back into regfileFolder under its data name, deleting the
        /// current file there first because CopyTo and MoveTo are called without overwrite. delFile
        /// true moves the backup and uses it up; false copies it, so the same backup can serve more
        /// folders. The closing check looks in regfileFolder for files with the backup names and
        /// throws if any is present.
        /// </summary>
        public void MoveBackVirtualizedFile(string regfileFolder, bool delFile)
        {
            DirectoryInfo regfileDir = new DirectoryInfo(regfileFolder);
            DirectoryInfo vsDir = new DirectoryInfo(m_virtualStoreBackFolder);

            FileInfo vsregfileSwfInstaller = new FileInfo(Path.Combine(vsDir.FullName, m_swfInstallerBak));
            FileInfo vsregfileWinRegswfinfo = new FileInfo(Path.Combine(vsDir.FullName, m_winRegswfinfoBak));
            FileInfo vsregfileDotnetData = new FileInfo(Path.Combine(vsDir.FullName, m_dotnetDataBak));

            if (vsregfileSwfInstaller.Exists)
            {
                // If DelFile could not remove the file, the copy or move below throws because its
                // target still exists.
                DelFile(Path.Combine(regfileDir.FullName, m_swfInstaller));

                if (delFile)
                {
                    vsregfileSwfInstaller.MoveTo(Path.Combine(regfileDir.FullName, m_swfInstaller));
                }
                else
                {
                    vsregfileSwfInstaller.CopyTo(Path.Combine(regfileDir.FullName, m_swfInstaller));
                }

            }
            vsregfileSwfInstaller.Refresh(); vsregfileWinRegswfinfo.Refresh(); vsregfileDotnetData.Refresh();

            if (vsregfileWinRegswfinfo.Exists)
            {
                DelFile(Path.Combine(regfileDir.FullName, m_winRegswfinfo));

                if (delFile)
                {
                    vsregfileWinRegswfinfo.MoveTo(Path.Combine(regfileDir.FullName, m_winRegswfinfo));
                }
                else
                {
                    vsregfileWinRegswfinfo.CopyTo(Path.Combine(regfileDir.FullName, m_winRegswfinfo));
                }

            }
            vsregfileSwfInstaller.Refresh(); vsregfileWinRegswfinfo.Refresh(); vsregfileDotnetData.Refresh();

            if (vsregfileDotnetData.Exists)
            {
                DelFile(Path.Combine(regfileDir.FullName, m_dotnetData));

                if (delFile)
                {
                    vsregfileDotnetData.MoveTo(Path.Combine(regfileDir.FullName, m_dotnetData));
                }
                else
                {
                    vsregfileDotnetData.CopyTo(Path.Combine(regfileDir.FullName, m_dotnetData));
                }
            }
            vsregfileSwfInstaller.Refresh(); vsregfileWinRegswfinfo.Refresh(); vsregfileDotnetData.Refresh();

            vsregfileSwfInstaller = null; vsregfileWinRegswfinfo = null; vsregfileDotnetData = null;

            vsregfileSwfInstaller = new FileInfo(Path.Combine(regfileDir.FullName, m_swfInstallerBak));
            vsregfileWinRegswfinfo = new FileInfo(Path.Combine(regfileDir.FullName, m_winRegswfinfoBak));
            vsregfileDotnetData = new FileInfo(Path.Combine(regfileDir.FullName, m_dotnetDataBak));

            if (vsregfileSwfInstaller.Exists || vsregfileWinRegswfinfo.Exists || vsregfileDotnetData.Exists)
            {
                throw new Exception("嘗試還原失敗!!");
            }

            vsregfileSwfInstaller = null; vsregfileWinRegswfinfo = null; vsregfileDotnetData = null;
        }

        /// <summary>
        /// Deletes the file only when it is present and swallows any error. A file that could not
        /// be removed then makes the caller's next move or copy throw.
        /// </summary>
        private void DelFile(string file)
        {       
            if (File.Exists(file))
            {
                try
                {
                    File.Delete(file);                   
                }
                catch (Exception)
                {                    
                }
            }
        }
            
    }
}
