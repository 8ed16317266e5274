/*
 * Finds running processes tied to a module name and terminates them. Every lookup goes through
 * haveProcess. It walks all processes and matches the main module name case-insensitively, and for
 * client lookups any loaded module as well. It returns one ProcessDetail per match, built from the
 * process id, main window title and main module name. The kill methods take those entries back by
 * id and ask each process to close its main window before forcing it. Cleanup scans both names,
 * then kills the client matches before the server matches.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace ObriVex
{
    class Go9ProcessController
    {
        #region --Public function--
        /// <summary>
        /// 強制結束程序
        /// </summary>
        /// <param name="proDetailList"></param>
        /// <returns>成功true, 失敗回傳false</returns>
        public bool KillProcess(List<ProcessDetail> proDetailList)
        {
            bool result = true;

            // Each entry is attempted even after a failure; result keeps the first false, so one
            // failed kill makes the whole call false. An empty list returns true.
            foreach (ProcessDetail pd in proDetailList) 
            {
                bool pdResult = KillProcess(Convert.ToInt32(pd.PID));
                if (result)
                    result = pdResult;
            }
            return result;
        }

        /// <summary>
        /// 強制結束程序
        /// </summary>
        /// <param name="pid"></param>
        /// <returns>成功true, 失敗回傳false</returns>
        public bool KillProcess(int pid)
        {
            try
            {
                Process targetPro = Process.GetProcessById(pid);
                if (targetPro == null)
                    return false;
                // CloseMainWindow returns false when there is no main window or it does not
                // respond, so such processes are killed at once. The rest get 5000 ms to exit
                // before Kill. Kill does not wait, so the exit is awaited before returning.
                if (!targetPro.CloseMainWindow())
                    targetPro.Kill();
                else
                    if (!targetPro.WaitForExit(5000))
                        targetPro.Kill();
                targetPro.WaitForExit();
                targetPro.Dispose();
            }
            catch (Exception)
            {
                // GetProcessById throws when no process has that id, for example one that exited
                // after the scan; failures in Kill or the waits also end here, and all report
                // false.
                return false;
            }

            return true;
        }

        /// <summary>
        /// 作業系統中是否有追音輸入法相關程序在執行
        /// </summary>
        /// <returns>有true, 沒有false</returns>
        public bool haveGoingRunning()
        {
            // The client scan runs first; when it finds something, the server scan is skipped.
            if (haveGoingClientRunning() || haveGoingServerRunning())
                return true;
            return false;
        }

        /// <summary>
        /// 作業系統中有追音輸入法客戶端相關程序在執行
        /// </summary>
        /// <returns>有true, 沒有false</returns>
        public bool haveGoingClientRunning()
        {
            List<ProcessDetail> procList = haveProcess("going9.ime", true);
            if (procList.Count > 0)
                return true;
            return false;
        }

        /// <summary>
        /// 作業系統中有追音輸入法伺服器相關程序在執行
        /// </summary>
        /// <returns>有true, 沒有false</returns>
        public bool haveGoingServerRunning()
        {
            List<ProcessDetail> procList = haveProcess("goimeserver.exe", false);
            if (procList.Count > 0)
                return true;
            return false;
        }

        /// <summary>
        /// 作業系統中是否有追音輸入法在執行
        /// </summary>
        /// <returns>有true, 沒有false</returns>
        public bool haveGoingClientRunning(string targetProcessFileName)
        {
            List<ProcessDetail> procList = haveProcess("going9.ime", true);
            foreach (ProcessDetail pd in procList)
            {
                // Case-insensitive substring test against each entry's FilesName; an empty target
                // matches any entry, since IndexOf of an empty string returns 0.
                if (pd.FilesName.ToLower().IndexOf(targetProcessFileName.ToLower()) > -1)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// 取得追音輸入法伺服器行程集合
        /// </summary>
        /// <returns>追音輸入法伺服器行程集合</returns>
        public List<ProcessDetail> getGoingServerRunningList()
        {
            return haveProcess("goimeserver.exe", false);
        }

        /// <summary>
        /// 取得追音輸入法客戶端行程集合
        /// </summary>
        /// <returns>追音輸入法客戶端行程集合</returns>
        public List<ProcessDetail> getGoingClientRunningList()
        {
            return haveProcess("going9.ime", true);
        }
        #endregion

        #region --Private function--
        private List<ProcessDetail> haveProcess(string name, bool checkLoadModule)
        {
            // An empty name matches nothing, which lets the cleanup methods skip one side by
            // passing "".
            if (string.IsNullOrEmpty(name))
                return new List<ProcessDetail>();

            List<ProcessDetail> result = new List<ProcessDetail>();

            bool hasFind;
            string modName;
            foreach (Process proc in Process.GetProcesses())
            {
                hasFind = false;
                modName = "";
                try
                {
                    // Reading MainModule throws for processes this one cannot inspect, such as
                    // protected system processes; they are disposed and skipped.
                    modName = proc.MainModule.ModuleName.ToLower();
                }
                catch
                {
                    proc.Dispose();
                    continue;
                }
                if (modName == name.ToLower())
                    hasFind = true;
                else 
                    if (checkLoadModule)
                    {
                        // Client lookups also search every loaded module, so a host process that
                        // loaded the module counts. A failure while listing modules is swallowed
                        // and leaves the process unmatched.
                        try
                        {
                            foreach (ProcessModule modElm in proc.Modules)
                            {
                                if (modElm.ModuleName.ToLower() == name.ToLower())
                                {
                                    hasFind = true;
                                    break;
                                }
                            }
                        }
                        catch
                        {
                        }
                    }
                // The stored name is the main module, not the matched one: a host whose main
                // module is notepad.exe and which loaded going9.ime is recorded as notepad.exe.
                if (hasFind)
                    result.Add(new ProcessDetail(proc.Id.ToString(), proc.MainWindowTitle, modName));
                // Each Process object is disposed after use; only the id, title and name leave the
                // loop.
                proc.Dispose();
            }
            return result;
        }

        public bool cleanupGoingProcess()
        {
            return cleanupProcess("goimeserver.exe", "going9.ime");
        }

        public bool cleanupGoingServerProcess()
        {
            return cleanupProcess("goimeserver.exe", "");
        }

        public bool cleanupGoingClientProcess()
        {
            return cleanupProcess("", "going9.ime");
        }

        private bool cleanupProcess(string targetServer, string targetClient)
        {
            // An empty target yields an empty list, which KillProcess treats as success, so a
            // one-sided cleanup can still return true.
            List<ProcessDetail> clientProcessDetail = haveProcess(targetClient, true);
            List<ProcessDetail> serverProcessDetail = haveProcess(targetServer, false);

            // Clients are killed before the server; if any client kill fails, the server is left
            // running and false is returned.
            if (!KillProcess(clientProcessDetail))
                return false;
            if (!KillProcess(serverProcessDetail))
                return false;
            return true;
        }
        #endregion
    }
}
