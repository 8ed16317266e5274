using System.Diagnostics;
using System.IO;

namespace CSharpShareCode
{
    /// <summary>
    /// 啟動外部程式。
    /// isWaitForExit：等待程式結束；isRunAsAdmin：以系統管理員權限(runas)啟動。
    /// </summary>
    public static class ExternalApplication
    {
        /// <summary>
        /// 啟動輸入法伺服器 goimeserver.exe。
        /// </summary>
        public static void CallGo9IMEServer()
        {
            StartProcess(Path.Combine(Go9.GetGoing9InstallDir(), "goimeserver.exe"), "", false, false);
        }

        /// <summary>
        /// 啟動偏好設定程式。
        /// </summary>
        public static void CallPreferencesAP(bool isWaitForExit, bool isRunAsAdmin)
        {
            StartProcess(Path.Combine(Go9.GetGoing9InstallDir(), "Go9Preferences.exe"), "", isWaitForExit, isRunAsAdmin);
        }

        /// <summary>
        /// 以指定參數啟動 Go9ManualAddIme.exe。
        /// </summary>
        public static void CallGo9ManualAddImeAP(string arguments, bool isWaitForExit, bool isRunAsAdmin)
        {
            StartProcess(Path.Combine(Go9.GetGoing9InstallDir(), "Go9ManualAddIme.exe"), arguments, isWaitForExit, isRunAsAdmin);
        }

        /// <summary>
        /// 執行系統的 reg.exe，成功時傳回 true。
        /// </summary>
        public static bool CallOS_RegAp(string arguments)
        {
            return StartProcess("reg.exe", arguments, true, false) == 0;
        }

        /// <summary>
        /// 執行系統的 icacls。
        /// </summary>
        public static void CallOS_iCaclsAp(string arguments)
        {
            StartProcess("icacls", arguments, true, false);
        }

        /// <summary>
        /// 執行系統的 mkdir。
        /// </summary>
        public static void CallOS_MkDirAp(string arguments)
        {
            StartProcess("mkdir", arguments, true, false);
        }

        /// <summary>
        /// 啟動程式，等待時傳回結束代碼，否則傳回 0；無法啟動時傳回 -1。
        /// </summary>
        private static int StartProcess(string fileName, string arguments, bool isWaitForExit, bool isRunAsAdmin)
        {
            ProcessStartInfo startInfo = new ProcessStartInfo(fileName, arguments);
            startInfo.UseShellExecute = isRunAsAdmin;
            if (isRunAsAdmin)
            {
                startInfo.Verb = "runas";
            }
            try
            {
                using (Process process = Process.Start(startInfo))
                {
                    if (!isWaitForExit || process == null)
                    {
                        return 0;
                    }
                    process.WaitForExit();
                    return process.ExitCode;
                }
            }
            catch (System.Exception ex)
            {
                FileLogController.WriteToErrLog("ExternalApplication.StartProcess", ex, fileName + " " + arguments);
                return -1;
            }
        }
    }
}
