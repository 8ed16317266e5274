using System;
using System.IO;
using CSharpShareCode;

namespace Go9ManualAddIme
{
    /// <summary>
    /// Deploys the product's default profile data: the files kept in the install folder's
    /// DeployData folder, copied into each user's data folder (ApplicationData\Going32).
    /// Failures are written to the error log.
    /// </summary>
    class GoingDeployHandler
    {
        private static string DeployDataDir
        {
            get { return Go9.GetGoing9InstallDir() + "\\DeployData"; }
        }

        /// <summary>
        /// Copies the deploy data into the user's data folder. A file the user already has is
        /// kept, so the user's own data is not overwritten.
        /// </summary>
        public void DeployProfile()
        {
            try
            {
                Directory.CreateDirectory(Go9.GetAppDataGoing32Dir());
                foreach (string file in Directory.GetFiles(DeployDataDir))
                {
                    string profileFile = Path.Combine(Go9.GetAppDataGoing32Dir(), Path.GetFileName(file));
                    if (!File.Exists(profileFile))
                    {
                        File.Copy(file, profileFile);
                    }
                }
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("GoingDeployHandler.DeployProfile", ex);
            }
        }

        /// <summary>
        /// Copies the files of the folder given after the switch into the deploy data, replacing
        /// files of the same name.
        /// </summary>
        public void CopyDeployData(Program.CommandArgvData sourceFolder)
        {
            try
            {
                string[] files = Directory.GetFiles(sourceFolder.ArgvData);
                Directory.CreateDirectory(DeployDataDir);
                foreach (string file in files)
                {
                    File.Copy(file, Path.Combine(DeployDataDir, Path.GetFileName(file)), true);
                }
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("GoingDeployHandler.CopyDeployData", ex, sourceFolder.ArgvData);
            }
        }

        public void DeleteDeployData()
        {
            try
            {
                if (Directory.Exists(DeployDataDir))
                {
                    Directory.Delete(DeployDataDir, true);
                }
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("GoingDeployHandler.DeleteDeployData", ex);
            }
        }

        /// <summary>
        /// Removes from the user's data folder the files that DeployProfile put there (those named
        /// in the deploy data); the folder's other files stay.
        /// </summary>
        public void DeleteProfile()
        {
            try
            {
                foreach (string file in Directory.GetFiles(DeployDataDir))
                {
                    File.Delete(Path.Combine(Go9.GetAppDataGoing32Dir(), Path.GetFileName(file)));
                }
            }
            catch (Exception ex)
            {
                FileLogController.WriteToErrLog("GoingDeployHandler.DeleteProfile", ex);
            }
        }
    }
}
