/*
 * Two small topmost progress windows and their helpers run a start-up check of the Profile.db and
 * phrase.db SQLite files. LoadingForm only animates its bar until SetCloseFlag is called, then
 * closes on the next tick. SecurityDataVerifier first logs the input method's running processes on
 * Load. If at least one database passes IsDBExist, it starts a ProcessTimer whose Elapsed handler
 * runs on a worker thread and stops the timer on entry. That handler clears the PhTab user files
 * and, when the stored SECURITY_VERSION differs or force mode is on, repairs both files through
 * sqlite3, validates every profile row, deletes the search-typing databases and rebuilds the
 * profile index. The result goes back through the timer's TProcessResult delegate, which marshals
 * to the UI thread, logs and closes the form, while m_forceCloseForm is the shared flag that
 * suppresses the close prompt and stops an aborted run from recording the version.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace ObriVex
{ 
    /// <summary>
    /// LoadingForm 的摘要描述。
    /// </summary>
    public class LoadingForm : System.Windows.Forms.Form
    {
        private System.Windows.Forms.ProgressBar progBarStatus;
        private System.Windows.Forms.Timer tProgress;
        /// <summary>
        /// Set only by SetCloseFlag; tProgress_Tick checks it after each bar update and closes the
        /// form on the first tick that sees it true.
        /// </summary>
        private bool m_isWaitClose = false;
        private ProcessTimer tProcess = new ProcessTimer();
        public LoadingForm()
        {
            InitializeComponent();
        }
        /// <summary>
        /// LoadingForm 的摘要描述。
        /// </summary>
        public LoadingForm(bool force)
        {
            InitializeComponent();
        }
        /// <summary>
        /// 強制設定可以關閉
        /// </summary>
        public void SetCloseFlag()
        {
            // Closing is not done here; it happens on the next tProgress tick, so the form stays
            // up for up to one timer interval after this call.
            m_isWaitClose = true;
        }
        
        private void LoadingForm_Load(object sender, System.EventArgs e)
        {
            // The bar starts moving only once the form has loaded; InitializeComponent sets no
            // Interval, so the Windows Forms timer ticks at its default 100 ms.
            this.tProgress.Start();            
        }

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// 清除任何使用中的資源
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// ControlBox, MaximizeBox and MinimizeBox are all off, so the title bar shows no buttons
        /// and closing is normally left to SetCloseFlag.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LoadingForm));
            this.progBarStatus = new System.Windows.Forms.ProgressBar();
            this.tProgress = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // progBarStatus
            // 
            this.progBarStatus.ForeColor = System.Drawing.Color.Blue;
            this.progBarStatus.Location = new System.Drawing.Point(-4, -2);
            this.progBarStatus.Name = "progBarStatus";
            this.progBarStatus.Size = new System.Drawing.Size(280, 21);
            this.progBarStatus.Step = 100;
            this.progBarStatus.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            this.progBarStatus.TabIndex = 0;
            // 
            // tProgress
            // 
            this.tProgress.Tick += new System.EventHandler(this.tProgress_Tick);
            // 
            // LoadingForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(275, 18);
            this.ControlBox = false;
            this.Controls.Add(this.progBarStatus);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LoadingForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "資料載入中 請稍候...";
            this.TopMost = true;
            this.Load += new System.EventHandler(this.LoadingForm_Load);
            this.ResumeLayout(false);

        }
        private void tProgress_Tick(object sender, System.EventArgs e)
        {
            // Value cycles 0..100 and then restarts, e.g. at Value 100 the test 101 > 100 resets
            // it to 0 instead of going past the bar's Maximum of 100.
            if (this.progBarStatus.Value + 1 > 100)
            {
                this.progBarStatus.Value = 0;
            }
            else
            {
                this.progBarStatus.Value += 1;
            }
            // The flag is checked after the bar is updated, so the last tick still advances the
            // bar before the form closes.
            if (m_isWaitClose)
            {
                this.Close();
            }
        }
    }


    /// <summary>
    /// 資料掃描安全性檢驗<br />
    /// 1.按 C# 命名慣例，正常應為 SecurityVertifier (安全性驗證)，但舊拼寫方式已散落至程式碼各處，故不修改(修改成本甚大)，請注意不要輸入錯誤<br />
    /// 2.檢測詞庫以及略語庫的一致性<br />
    /// 3.修復或者清理區無法還原的資料
    /// </summary>
    public class SecurityDataVerifier : System.Windows.Forms.Form
    {
        /// <summary>
        /// 個人詞庫的預設名稱
        /// </summary>
        public const string PROFILE_DB_NAME = "Profile.db";
        /// <summary>
        /// 略語庫的預設名稱
        /// </summary>
        public const string PHRASE_DB_NAME = "phrase.db";

        /// <summary>
        /// Prefix of the monthly log file name that FileLog builds.
        /// </summary>
        private const string SECURITY_LOG_NAME = "SDVerifierLog";
        /// <summary>
        /// Compared with the SECURITY_VERSION entry in the exe config and also part of the log file
        /// name; changing it makes the next start run the full repair again and write to a new log
        /// file.
        /// </summary>
        private const string SECURITY_CHECK_VERSION = "2012.1101.18";
        private const string SECURITY_VERSION_TAG = "SECURITY_VERSION";
        /// <summary>
        /// Matched against upper-cased dump lines in replaceRollback2Commit, so it must stay in
        /// upper case.
        /// </summary>
        private const string SQL_DUMP_ROLLBACK_STRING = "ROLLBACK;";
        private const string SQL_DUMP_COMMIT_STRING = "COMMIT;";
        
        /// <summary>
        /// Base title; AddInformationInTitle appends each step's suffix to this value rather than
        /// to the current title.
        /// </summary>
        private const string m_DefaultTitle = "整體資料庫掃描(詞庫、略語庫)";
		private System.Windows.Forms.ProgressBar progBarStatus;
        private System.Windows.Forms.Timer tProgress;
        /// <summary>
        /// True only through the bool constructor; it makes tProcess_Elapsed run every repair step
        /// even when the stored version already matches.
        /// </summary>
        private bool m_forceMode = false;
        /// <summary>
        /// Set by processDone before anything else. FormClosing reads it to skip the confirmation
        /// prompt, Shown reads it to close a form that finished during Load, and tProcess_Elapsed
        /// reads it to avoid recording the version after an abort.
        /// </summary>
        private bool m_forceCloseForm = false;
        /// <summary>
        /// Fixed at construction, so every log entry from one run goes to the file for the month
        /// the run started, even if the run crosses into a new month.
        /// </summary>
        private DateTime m_appStartDatetime;
        /// <summary>
        /// Null or empty means the default Going32 app-data folder is used, as the getter below
        /// shows.
        /// </summary>
        private string m_targetFolderPath;
        /// <summary>
        /// 指定資料庫路徑
        /// </summary>
        public string TargetFolderPath
        {
            get 
            {
                if (string.IsNullOrEmpty(m_targetFolderPath))
                {
                    return CSharpShareCode.Go9.GetAppDataGoing32Dir();
                }
                return m_targetFolderPath;
            }
            set
            {
                m_targetFolderPath = value;
                // Also redirects the shared file logger to the same folder, so the logs written by
                // FileLog end up next to the databases being checked.
                CSharpShareCode.FileLogController.TargetFolder = value;
            }
        }

        /// <summary>
        /// A System.Timers.Timer, so its Elapsed handler and every repair step run off the UI
        /// thread; their title updates, message boxes and the final result reach the form only
        /// through Invoke.
        /// </summary>
        private ProcessTimer tProcess = new ProcessTimer();
        
		public SecurityDataVerifier()
        {
            this.Text = m_DefaultTitle;
            // The title and start time are set before InitializeComponent, which then overwrites
            // Text with the designer title until the first AddInformationInTitle call.
            this.m_appStartDatetime = DateTime.Now;
            // Windows Form 設計工具的 InitializeComponent 需要這項呼叫
            InitializeComponent();
        }

        /// <summary>
        /// 啟動自動強制檢查
        /// </summary>
        /// <param name="force"></param>
        public SecurityDataVerifier(bool force)
        {
            this.Text = m_DefaultTitle;
            this.m_appStartDatetime = DateTime.Now;
            // Windows Form 設計工具的 InitializeComponent 需要這項呼叫
            InitializeComponent();
            // Set after InitializeComponent; the flag is read only later, in tProcess_Elapsed.
            this.m_forceMode = force;
        }
        /// <summary>
        /// 更新視窗標題
        /// </summary>
        /// <param name="msg">後續附加的訊息</param>
        public void AddInformationInTitle(string msg)
        {
            // Called from the worker thread during repairs, so it re-enters itself on the UI
            // thread through Invoke, which blocks until the title is set.
            if (this.InvokeRequired)
            {
                SetText _SetControlText = new SetText(AddInformationInTitle);
                this.Invoke(_SetControlText, msg);
            }
            else
            {
                this.Text = m_DefaultTitle + msg;
            }
        }
        /// <summary>
        /// 檢查指定資料庫是否存在
        /// </summary>
        /// <param name="strDBName">資料庫全名(附帶附檔名)</param>
        /// <returns></returns>
        public bool IsDBExist(string strDBName)
        {
            // The size is taken in whole KB by integer division, e.g. 6143 bytes gives 5 and is
            // rejected, while 6144 bytes gives 6 and passes.
            FileInfo fiTargetDB = new FileInfo(Path.Combine(this.TargetFolderPath, strDBName));
            long size = 0;
            try
            {
                // Length throws for a missing file; the catch leaves size at 0, and the Exists
                // test below then reports the file as absent.
                size = fiTargetDB.Length / 1024;
            }
            catch { }
            // A file of 5 KB or less is treated the same as a missing one: it is logged and
            // reported as not existing.
            if (!fiTargetDB.Exists || size <= 5)
            {
                this.FileLog("IsProfileDBExist", 
                    new Exception("找不到詞庫資料庫(或是不合法的檔案大小)"),
                    "所指定的目錄找不到詞庫資料庫(或是不合法的檔案大小)",
                    fiTargetDB.FullName);
                return false;
            }
            else
                return true;
        }

        /// <summary>
        /// 程式開啟時，檢查指定位置的詞庫跟略語庫是否有問題<br />
        /// 檢查項目<br />
        /// 0.監測兩個資料庫是否存在<br />
        /// 1.監測兩個資料庫內部結構是否存在損壞<br />
        /// 2.監測詞庫內部的資料是否存在問題，例如鍵碼與音碼不符合等<br />
        /// 3.若在監測過程發現錯誤，則自動加以修復</br>
        /// 4.若自動修復狀態決定無法進行修復，則自動進行清理動作
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void SecurityDataVerifier_Load(object sender, System.EventArgs e)
        {
            try
            {
                // Logs the start of the run with the current title, before any check can fail.
                this.FileLog("SecurityDataVerifier", new Exception("啟動" + this.Text), "");
                this.GetIMERunningInfo();

                //檢驗資料庫存在性
                if (IsDBExist(SecurityDataVerifier.PROFILE_DB_NAME) == false &&
                    IsDBExist(SecurityDataVerifier.PHRASE_DB_NAME) == false)
                {
                    // Both files absent (the phrase file is only checked when the profile file is
                    // missing). waitFrmLoaded=true sets the close flag without calling Close
                    // during Load; SecurityDataVerifier_Shown then closes the form.
                    this.processDone(false, true);
                    return;
                }
                // The UI progress timer starts only once at least one database was found, so a
                // skipped run never animates the bar.
                this.tProgress.Start();
                
                // The repair work starts about one second after Load, which leaves the window time
                // to appear before the worker thread begins.
                this.tProcess.Interval = 1000;
                this.tProcess.Elapsed += new System.Timers.ElapsedEventHandler(this.tProcess_Elapsed);
                // The completion callback is stored on the timer itself; tProcess_Elapsed reads it
                // back from the sender and calls it with the overall result.
                tProcess.TProcessResult += new TimerProcessResult(this.processDone);
                this.tProcess.Enabled = true;
                this.tProcess.Start();
            }
            catch (Exception ex)
            {
                // Any failure while starting is logged with its stack trace and ends the run as
                // not completed, with the close deferred to Shown.
                FileLog("SecurityDataVerifier", ex, ex.StackTrace);
                this.processDone(false, true);
            }
        }

        private void GetIMERunningInfo()
        {
            // Only collects information for the log; nothing here affects whether the checks run.
            Go9ProcessController goCtrl = new Go9ProcessController();
            List<ProcessDetail> goingClients = goCtrl.getGoingClientRunningList();
            List<ProcessDetail> goingServers = goCtrl.getGoingServerRunningList();

            StringBuilder strbClients = new StringBuilder();
            StringBuilder strbServers = new StringBuilder();
            foreach (ProcessDetail detail in goingClients)
            {
                strbClients.Append(detail.TitleName + "\t" + detail.FilesName);
                strbClients.Append(Environment.NewLine);
            }
            // A placeholder line is logged when no client process was returned, so the log always
            // shows a clients section.
            if (strbClients.Length == 0)
            {
                strbClients.Append("輸入法並未被使用");
            }
            strbClients.Append(Environment.NewLine);

            foreach (ProcessDetail detail in goingServers)
            {
                strbServers.Append("追音伺服器\t" + detail.FilesName);
                strbServers.Append(Environment.NewLine);
            }
            // A placeholder line likewise stands in when no server process was listed.
            if (strbServers.Length == 0)
            {
                strbServers.Append("尚未啟動");
            }
            strbServers.Append(Environment.NewLine);

            FileLog("GetIMERunningInfo", new Exception("輸入法執行狀態"), 
                "『應用程式』使用情況：" + Environment.NewLine +
                strbClients.ToString() + Environment.NewLine +
                "『追音伺服器』使用情況：" + Environment.NewLine +
                strbServers.ToString() + Environment.NewLine);
        }

        private void tProcess_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // The sender is the ProcessTimer whose TProcessResult was set in
            // SecurityDataVerifier_Load; every path below reports through it exactly once, except
            // for the aborted-run return.
            ProcessTimer pt = (ProcessTimer)sender;
            try
            {
                // Stopping the timer first means the work is not started again at the next
                // one-second interval.
                tProcess.Stop();
                // PhTab cleanup runs on every start, before and regardless of the version check.
                this.CleanPhTabUserDB();
                //如果版本比上次處理的還舊，就重新執行開啟時的掃描檢查
                // The steps are joined with a non-short-circuit &, so every repair step runs even
                // after an earlier one fails. The version is recorded only when all of them return
                // true, so a failed run is repeated at the next start. `!=` binds tighter than
                // `&`, so the last term is just the index result.
                if (!this.isSameVersion() | this.m_forceMode)
                {
                    //先逐一次進行修復動作
                    if (RepairDB(SecurityDataVerifier.PROFILE_DB_NAME) &
                        RepairDB(SecurityDataVerifier.PHRASE_DB_NAME) &
                        this.VerifierData() &   //短結巴，平結巴，反初查檢驗
                        this.DeleteSearchTypingDatabase() &
                        CreateProfileTableIndex() != false)
                    {
                        // The user aborted while the steps ran: processDone has already closed the
                        // form, so neither the version nor a result is recorded and the repair
                        // runs again at the next start.
                        if (m_forceCloseForm)
                        {
                            return;
                        }
                        // Recording the version is what makes later starts skip the repair; it
                        // happens only after every step returned true.
                        this.setConfiguration(SECURITY_VERSION_TAG, SECURITY_CHECK_VERSION);
                        pt.TProcessResult(true);
                    }
                    else
                    {
                        // At least one step failed; no version is stored, so the repair is
                        // attempted again at the next start.
                        pt.TProcessResult(false);
                    }                    
                }
                else
                {
                    // The stored version matches and force mode is off, so only the PhTab cleanup
                    // ran and the run counts as successful.
                    pt.TProcessResult(true);
                }
            }
            catch (Exception ex)
            {
                // Exceptions from the config file access or from a step that does not catch its
                // own errors end up here and are reported as a failed run.
                this.FileLog("SecurityDataVerifier", ex);
                pt.TProcessResult(false);
            }
        }

        private void ShowMessageBox(string message, MessageBoxButtons btn, MessageBoxIcon icon)
        {
            // Called from the worker thread during VerifierData, so the message box is shown on
            // the UI thread with this form as owner through Invoke.
            if (this.InvokeRequired)
            {
                Message _message = new Message(this.ShowMessageBox);
                this.Invoke(_message, message, btn,icon);
            }
            else
            {
                MessageBox.Show(this, message, this.Text, btn, icon);
            }
        }

        private void processDone(bool result)
        {
            // Entry point for the TProcessResult callback from the worker thread; Invoke moves the
            // call onto the UI thread before the form is closed.
            if (this.InvokeRequired)
            {
                TimerProcessResult _processDone = new TimerProcessResult(this.processDone);
                this.Invoke(_processDone, result);
            }
            else
            {
                // waitFrmLoaded=false because the form is already shown at this point, so it can
                // be closed right away.
                this.processDone(result, false);
            }
        }
        private void processDone(bool result, bool waitFrmLoaded)
        {
            // Set before Close so SecurityDataVerifier_FormClosing does not ask the user again.
            this.m_forceCloseForm = true;
            // Stops the worker timer in case it has not fired yet, e.g. when the user aborts
            // during the first second.
            tProcess.Stop();

            string strResult = result ? "成功執行完成" : "未完成或中斷執行";
            this.FileLog("SecurityDataVerifier", new Exception("結束" + this.Text), "執行結果:" + strResult);
            // When called from Load with waitFrmLoaded=true, the close is left to
            // SecurityDataVerifier_Shown.
            if (!waitFrmLoaded)
            {
                this.Close();
            }
            
        }
        private void tProgress_Tick(object sender, System.EventArgs e)
        {
            // Same wrap-around as LoadingForm: Value goes 0..100 and then resets to 0.
            if (this.progBarStatus.Value + 1 > 100)
            {
                this.progBarStatus.Value = 0;
            }
            else
            {
                this.progBarStatus.Value += 1;
            }            
        }
        private bool isSameVersion()
        {
            // GetConfiguration writes an empty SECURITY_VERSION entry when the key is absent, so
            // the first run creates the key, compares "" with the version and returns false.
            if (GetConfiguration(SecurityDataVerifier.SECURITY_VERSION_TAG, "") ==
                SecurityDataVerifier.SECURITY_CHECK_VERSION)
                return true;
            else
                return false;
        }

        private void FileLog(string actionName, Exception logEx, params string[] logMessage)
        {
            // Yields "SDVerifierLog(Pattern_<version>)_<yyyyMM of start>.txt", so each check
            // version and each start month gets its own log file.
            string fileName = SecurityDataVerifier.SECURITY_LOG_NAME +"(Pattern_"+SECURITY_CHECK_VERSION+")_"+ this.m_appStartDatetime.ToString("yyyyMM") + ".txt";
            CSharpShareCode.FileLogController.WriteToErrLog(fileName, actionName, logEx, logMessage);
        }

        private bool CreateProfileTableIndex()
        {
            // The controller is disposed when the using block ends, whether or not the index was
            // created.
            this.AddInformationInTitle("-Profile索引項目");
            using (Go9Util.Database.Controller.ProfileController userCtrl = new Go9Util.Database.Controller.ProfileController())
            {
                userCtrl.SetFolderPath(this.TargetFolderPath);
                // The step's result is exactly the controller's CreateProfileIndex result; a
                // failure is logged and makes the whole run fail.
                if(userCtrl.CreateProfileIndex())
                {
                    return true;
                }
                else
                {
                    this.FileLog("CreateProfileTableIndex", new Exception("自動建立Profile索引"), "已無法建立索引");
                    return false;
                }
            }
        }

        private bool DeleteSearchTypingDatabase()
        {
            try
            {
                this.AddInformationInTitle("-檢驗資料庫項目");
                
                // Only these two files in the target folder are removed; a file that does not
                // exist is skipped and does not count as a failure.
                FileInfo fiSearchTypingEN = new System.IO.FileInfo(Path.Combine(this.TargetFolderPath, "SearchTypingDataENG.db"));
                FileInfo fiSearchTypingZH = new System.IO.FileInfo(Path.Combine(this.TargetFolderPath, "SearchTypingDataZH.db"));
                try
                {
                    if (fiSearchTypingEN.Exists)
                    {
                        fiSearchTypingEN.Delete();
                    }
                    if (fiSearchTypingZH.Exists)
                    {
                        fiSearchTypingZH.Delete();
                    }
                }
                catch (Exception ex)
                {
                    throw ex;
                }
            }
            catch (Exception ex)
            {
                // A failed delete is logged and returns false, which keeps the version from being
                // recorded.
                FileLog("DeleteSearchTypingDatabase Fail", ex);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns false if any target still exists afterwards. Refresh is needed before and after
        /// because FileInfo caches Exists. Exceptions from Delete reach the caller.
        /// </summary>
        private bool deleteFile(params FileInfo[] fiTargets)
        {
            // Starts true, so an empty argument list, or targets that never existed, report
            // success.
            bool isDeleteSuccess = true;
            foreach (FileInfo dbfi in fiTargets)
            {
                dbfi.Refresh();
                if (dbfi.Exists)
                {
                    dbfi.Delete();
                }
                dbfi.Refresh();
                if (dbfi.Exists)
                {
                    isDeleteSuccess = false;
                }
            }
            return isDeleteSuccess;
        }

        /// <summary>
        /// 修復資料庫
        /// </summary>
        private bool RepairDB(string targetDBName)
        {
            // sqlite3.exe and sqlite3.bat are written from embedded resources into the application
            // folder each time, and the finally block deletes them again.
            FileInfo fiExecutableFile = new FileInfo(Path.Combine(Application.StartupPath, "sqlite3.exe"));
            FileInfo fiExecutableFileBat = new FileInfo(Path.Combine(Application.StartupPath, "sqlite3.bat"));
            
            FileInfo fiTargetDB = new FileInfo(Path.Combine(TargetFolderPath, targetDBName));
            // The working copy is the database path plus ".tmp". It is rebuilt from the dump and
            // then copied back over the original.
            FileInfo fiTargetRepairDB = new FileInfo(fiTargetDB.FullName + ".tmp");
            // Both databases use the same dump file name, so it is deleted before and after each
            // repair to keep one run's dump out of the next.
            FileInfo fiTargetSQLDumpFile = new FileInfo(Path.Combine(TargetFolderPath, @"dbDumptmp.sql"));

            StringBuilder strbLog = new StringBuilder();

            try
            {
                // Leftovers from an earlier interrupted run must be gone first: the later CopyTo
                // to the .tmp path does not overwrite, and the dump step writes to a fixed name.
                if (!deleteFile(fiTargetRepairDB))
                {
                    throw new Exception("無法刪除檔案(請手動刪除)" + Environment.NewLine + fiTargetRepairDB.FullName);
                }
                if (!deleteFile(fiTargetSQLDumpFile))
                {
                    throw new Exception("無法刪除檔案(請手動刪除)" + Environment.NewLine + fiTargetSQLDumpFile.FullName);
                }
                //檢驗SQLite3執行引擎存在與否
                ResourceTools.RecreateExecutableResources("sqlite3.exe", fiExecutableFile.FullName);//準備重新建立sqlite3.exe
                // Only the exe is checked after recreation; a missing bat shows up later, when the
                // dump file is not produced.
                ResourceTools.RecreateExecutableResources("sqlite3.bat", fiExecutableFileBat.FullName);//準備重新建立sqlite3.bat
                fiExecutableFile.Refresh();
                // Refresh is needed because FileInfo caches Exists from before the recreation.
                if (!fiExecutableFile.Exists)
                {
                    throw new Exception("無法找到SQLite引擎" + Environment.NewLine + fiExecutableFile.FullName);
                }

                //檢查該資料庫的完整性
                string arguments = "\"" + fiTargetDB.FullName + "\" \"pragma integrity_check\"";
                RunProcessResult runResult = this.RunProcess(fiExecutableFile, TargetFolderPath, arguments, ref strbLog);
                //若發現檢驗結果，回應碼為ok，則不進行修復流程
                if (runResult.OutputResult.Trim().Equals("ok"))
                {
                    // A database whose check prints exactly "ok" (after trimming) is left
                    // untouched. The finally block still logs and deletes the helper files.
                    return true;
                }
                // Only these exit codes are treated as a completed check that found problems. Any
                // other code, including the -1 that RunProcess returns when it could not read an
                // exit code, aborts the repair.
                const int __OK = 0;
                const int __BUSY = 7;
                const int __CORRUPT = 11;
                if (runResult.ExitCode != __OK &&
                    runResult.ExitCode != __BUSY &&
                    runResult.ExitCode != __CORRUPT)
                {
                    // This is reached only when the output was not "ok"; a null output from
                    // RunProcess fails earlier at Trim and also lands in the catch below.
                    throw new Exception("SQLite引擎未成功執行 : " + Environment.NewLine +
                        runResult.ErrorOutputResult);
                }

                // From here on the database is treated as damaged, and the integrity output is
                // kept in the log.
                strbLog.Append("資料庫完整性偵測_發現結構或內容不完整" + Environment.NewLine + 
                    runResult.OutputResult + Environment.NewLine);

                //先將檔案複製到別的地方做為備份，因為底下有暴力的刪除指令，可能導致資料徹底毀損
                string backupPath = CSharpShareCode.Go9.GetAppDataGoing32Dir() +
                    @"byBrinerioDBRepair(" + System.DateTime.Now.ToString("yyyyMMdd_HHmmsss") + ")";
                strbLog.Append("備份至目標資料夾: " + backupPath + Environment.NewLine); 
                // The whole target folder is copied before anything is changed, so the original
                // files survive even if the rebuild below fails.
                ObriVex.Library.DirectoryCopy.CopyDirectory(this.TargetFolderPath, backupPath, true);

                //偵測到有問題的檔案，嘗試進行修復動作
                //複製此一嚴重受損的檔案，並新增*.tmp的附檔名
                strbLog.Append("[修復]複製檔案至" + fiTargetRepairDB.FullName + Environment.NewLine);
                // The dump is taken from a copy, so a failing sqlite3 run cannot alter the
                // original database before the rebuilt file replaces it.
                fiTargetDB.CopyTo(fiTargetRepairDB.FullName);
                fiTargetRepairDB.Refresh();
                if (fiTargetRepairDB.Exists)
                {
                    strbLog.Append("[修復]複製成功" + Environment.NewLine);
                }
                else
                {
                    throw new Exception("[修復]複製失敗" + Environment.NewLine);
                }
                //對此檔案進行sql dump
                arguments = "Dump \"" + fiTargetRepairDB.FullName + "\" \"" + fiTargetSQLDumpFile.FullName + "\"";
                // The batch file gets a "Dump" verb, the copy and the dump path, and runs with the
                // application directory as its working directory.
                runResult = this.RunProcess(fiExecutableFileBat,
                    Path.GetDirectoryName(Application.ExecutablePath),
                    arguments, ref strbLog);
                //重構檔案
                replaceRollback2Commit(fiTargetSQLDumpFile);
                // The ROLLBACK rewrite above runs before this check; when no dump was produced,
                // that rewrite only logs its own read error, and this check is what stops the
                // repair.
                fiTargetSQLDumpFile.Refresh();
                if (!fiTargetSQLDumpFile.Exists)
                {
                    throw new Exception("[修復]Dump Database Data Fail" + Environment.NewLine + 
                        runResult.ErrorOutputResult);
                }
                //刪除此資料庫
                if (!deleteFile(fiTargetRepairDB))
                {
                    // The .tmp copy must be removed so that the "Create" step below builds a new
                    // database file at that path instead of reusing the damaged copy.
                    throw new Exception("[修復]無法刪除此檔:" + fiTargetRepairDB.FullName + Environment.NewLine);
                }
                //根據所匯出的SQL檔案產生資料庫檔
                arguments = "Create \"" + fiTargetRepairDB.FullName + "\" \"" + fiTargetSQLDumpFile.FullName + "\"";
                // The batch file's "Create" verb rebuilds the .tmp database from the dump; success
                // is judged only by the file existing afterwards.
                runResult = this.RunProcess(
                    fiExecutableFileBat, 
                    Path.GetDirectoryName(Application.ExecutablePath), 
                    arguments, 
                    ref strbLog);
                fiTargetRepairDB.Refresh();
                if (!fiTargetRepairDB.Exists)
                {
                    throw new Exception("[修復]無法產生還原檔" + Environment.NewLine + 
                        runResult.ErrorOutputResult);
                }
                strbLog.Append("[修復]開始還原..." + Environment.NewLine);
                //複製出新的資料庫檔
                try
                {
                    // Overwrites the original database with the rebuilt one, and this is the only
                    // step that changes the original file.
                    fiTargetRepairDB.CopyTo(fiTargetDB.FullName, true);
                }
                catch (Exception ex)
                {
                    throw ex;
                }
                strbLog.Append("[修復]修復完成!!" + Environment.NewLine);
                
            }
            catch (Exception ex)
            {
                // Every failure is turned into a log line and a false result, so RepairDB does not
                // throw to its caller for errors raised inside this try.
                strbLog.Append(ex.Message);
                return false;
            }
            finally
            {
                //Log these message
                this.FileLog("RepairDB(" + targetDBName + ")", new Exception("資料庫完整性檢查結果"), strbLog.ToString());
                //delete tmp file, that maybe left on here
                deleteFile(fiExecutableFile,fiExecutableFileBat,fiTargetRepairDB,fiTargetSQLDumpFile);
            }
            // Reached only after a full rebuild; the early "ok" path returns true inside the try.
            return true;
        }
        /// <summary>
        /// 經SQL Dump後在資料庫末端會出現 "ROLLBACK;"，會造成資料還原的時候最後一筆資料未被確實的寫入 <br />
        /// 為求檢查程序完畢後能保有安全性，故特別加上一個步驟，將 "ROLLBACK;" 換成 "COMMIT;" 字樣
        /// </summary>
        /// <param name="targetFile">經SQL Dump過後的檔案</param>
        private void replaceRollback2Commit(FileInfo targetFile)
        {
            try
            {
                // The whole dump is read into memory and split on Environment.NewLine;
                // RemoveEmptyEntries drops empty lines throughout the file, not only at the end.
                string strInput = File.ReadAllText(targetFile.FullName);
                string[] strMultiLines = strInput.Split(new String[] { Environment.NewLine },
                    StringSplitOptions.RemoveEmptyEntries);

                // Walks backwards from the last line; each trailing line containing "ROLLBACK;"
                // becomes "COMMIT;", and the first line without it ends the walk. E.g. ["INSERT
                // …;", "ROLLBACK;"] becomes ["INSERT …;", "COMMIT;"].
                for (int i = strMultiLines.Length - 1; i >= 0; i--)
                {
                    if (!String.IsNullOrEmpty(strMultiLines[i]))
                    {
                        // ToUpper makes the match case-insensitive, so "rollback;" is replaced as
                        // well.
                        if (strMultiLines[i].ToUpper().Contains(SQL_DUMP_ROLLBACK_STRING))
                        {
                            strMultiLines[i] = SecurityDataVerifier.SQL_DUMP_COMMIT_STRING;
                        }
                        else
                        {
                            break;
                        }
                    }
                }
                // The lines are rejoined without a trailing newline and written back over the same
                // file.
                File.WriteAllText(targetFile.FullName, String.Join(Environment.NewLine, strMultiLines));
            }
            catch (Exception ex)
            {
                // Errors are only logged; the caller decides from whether the dump file exists.
                FileLog("replaceRollback2Commit Fail", ex);
            }
        }
        /// <summary>
        /// Holds what RunProcess could collect; the output fields stay null when the process could
        /// not be started or read.
        /// </summary>
        private struct RunProcessResult
        {
            public int ExitCode;
            public string OutputResult;
            public string ErrorOutputResult;
        }
        private RunProcessResult RunProcess(
            FileInfo targetApp, string workingDir, string arguments, ref StringBuilder logBuf)
        {
            RunProcessResult result = new RunProcessResult();
            // -1 marks "no exit code obtained"; RepairDB's exit-code check treats it as an engine
            // failure.
            result.ExitCode = -1;
            try
            {
                using (Process p = new Process())
                {
                    p.StartInfo.CreateNoWindow = true; //隱藏cmd視窗
                    p.StartInfo.UseShellExecute = false; //設定啟動行為為 NO, 不會矇混視窗的環境			
                    p.StartInfo.RedirectStandardOutput = true; //讀取output資料
                    p.StartInfo.RedirectStandardError = true;
                    p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden; //隱藏視窗
                    p.StartInfo.FileName = targetApp.FullName; //執行程式的路徑
                    p.StartInfo.WorkingDirectory = workingDir; //執行工作目錄
                    p.StartInfo.Arguments = arguments; //執行參數
                    p.Start();
                    // Waits up to one second; the ReadToEnd calls below then block until the
                    // process closes its output streams.
                    p.WaitForExit(1000);
                    result.OutputResult = p.StandardOutput.ReadToEnd();
                    result.ErrorOutputResult = p.StandardError.ReadToEnd();
                    result.ExitCode = p.ExitCode;
                }
            }
            catch
            {
            }
            // Exceptions are swallowed, so the caller only sees the partially filled result.
            return result;
        }
        /// <summary>
        /// 移除現有已發生的語意資訊錯誤檔
        /// </summary>
        private void CleanPhTabUserDB()
        {
            // The log buffer is written below whether or not the deletes succeed.
            StringBuilder strbLog = new StringBuilder();
            try
            {
                this.AddInformationInTitle("-清除舊的語意資訊檔");
                strbLog.AppendLine("[開始]清除舊的語意資訊檔");
                // The four files sit in the PhTab folder under the Going9 install directory, not
                // under TargetFolderPath.
                FileInfo fiUserDB = new FileInfo(Path.Combine(CSharpShareCode.Go9.GetGoing9InstallDir(), @"PhTab\USER.~DB"));
                if (fiUserDB.Exists) fiUserDB.Delete();
                FileInfo fiUserIC = new FileInfo(Path.Combine(CSharpShareCode.Go9.GetGoing9InstallDir(), @"PhTab\USER.~IC"));
                if (fiUserIC.Exists) fiUserIC.Delete();
                FileInfo fiUserDIC = new FileInfo(Path.Combine(CSharpShareCode.Go9.GetGoing9InstallDir(), @"PhTab\USER.DIC"));
                if (fiUserDIC.Exists) fiUserDIC.Delete();
                FileInfo fiUserUDB = new FileInfo(Path.Combine(CSharpShareCode.Go9.GetGoing9InstallDir(), @"PhTab\USER.UDB"));
                if (fiUserUDB.Exists) fiUserUDB.Delete();
                strbLog.AppendLine("[完成]清除舊的語意資訊檔");
            }
            catch (Exception ex)
            {
                // The first failing delete stops the rest, and its message is logged separately
                // from the progress buffer.
                FileLog("CleanPhTabUserDB", new Exception("清除舊的語意資訊"), ex.Message);
            }
            // Always logged; after a failure the buffer lacks the "[完成]" line, which shows that
            // cleanup stopped partway.
            FileLog("CleanPhTabUserDB", new Exception("清除舊的語意資訊"), strbLog.ToString());
        }

        /// <summary>
        /// 掃描資料庫內容項目
        /// </summary>
        private bool VerifierData()
        {
            // Rows are checked one by one, and the method returns true only when no exception
            // occurred and no row was left unrepaired.
            this.AddInformationInTitle("-個人詞庫");
            int unrepairedCount = 0;
            StringBuilder strb = new StringBuilder();
            List<VerifierType> problemTypes = null;
            using (Go9Util.Database.Controller.ProfileController profileCtrl = new Go9Util.Database.Controller.ProfileController())
            {
                profileCtrl.SetFolderPath(this.TargetFolderPath);

                // All deletes share one transaction. An exception rolls back every deletion made
                // so far in this pass and fails the step.
                System.Data.SQLite.SQLiteTransaction transactionHandle = profileCtrl.BeginTransaction();

                try
                {
                    // Normal entries and temporary vocabulary entries are checked in one list, so
                    // the progress count covers both.
                    List<Go9Util.Database.Model.Profile> dataCollection = profileCtrl.Select();
                    dataCollection.AddRange(profileCtrl.SelectTemporaryVoc());

                    int _curCount = 0;
                    foreach (Go9Util.Database.Model.Profile profile in dataCollection)
                    {
                        _curCount += 1;
                        // Each row causes one synchronous Invoke to the UI thread to update the
                        // title with a count such as "3/120".
                        this.AddInformationInTitle("-個人詞庫" + _curCount.ToString() + "/" + dataCollection.Count);
                        problemTypes = new List<VerifierType>();
                        bool isInvalid = false;
                        bool isFixSuccess = false;
                        // When GetCountByByBPMFNBrinerioNPattern returns 0, the entry is marked
                        // BrinerioKeyProblem and deleted.
                        if (profileCtrl.GetCountByByBPMFNBrinerioNPattern(profile) == 0)
                        {
                            problemTypes.Add(VerifierType.BrinerioKeyProblem);
                            isInvalid = true;

                            // unrepairedCount counts the entry when Delete fails or the count is still
                            // nonzero afterwards. Only a successful delete is logged as fixed.
                            if (!profileCtrl.Delete(profile, true) ||
                                profileCtrl.GetCountByByBPMFNBrinerioNPattern(profile) != 0)
                            {
                                unrepairedCount += 1;
                            }
                            else
                            {
                                isFixSuccess = true;
                            }
                        }
                        if (!ObriVex.Library.UserDicRuleProvider.DataVerifier(
                            profile.keystrokes,
                            profile.pattern))
                        {
                            isInvalid = true;
                            problemTypes.Add(VerifierType.DataVerifierProblem);
                            // A Delete that returns false counts toward unrepairedCount and is not
                            // logged as fixed. After a successful delete, an entry with
                            // IsLengthVerifierFail set skips the report below.
                            if (!profileCtrl.Delete(profile, true))
                            {
                                unrepairedCount += 1;
                            }
                            else if (ObriVex.Library.UserDicRuleProvider.IsLengthVerifierFail)
                            {
                                continue;
                            }
                            else
                            {
                                isFixSuccess = true;
                            }
                        }
                        if (isInvalid)
                        {
                            strb.Append("異常類型 : ");
                            foreach (VerifierType vType in problemTypes)
                            {
                                strb.Append(vType.ToString());
                            }
                            strb.Append(Environment.NewLine);

                            strb.Append("修復結果 : ");
                            if (isFixSuccess)
                            {
                                strb.Append("成功修復");
                            }
                            else
                            {
                                strb.Append("無法修復");
                            }
                            strb.Append(Environment.NewLine);

                            strb.Append("修復內容 : ");
                            strb.Append(Environment.NewLine);
                            strb.Append("\t\tPattern : ");
                            strb.Append(profile.pattern);
                            strb.Append(Environment.NewLine);
                            strb.Append("\t\tKeystrokes : ");
                            strb.Append(profile.keystrokes);
                            strb.Append(Environment.NewLine);
                            strb.Append("\t\tBrinerioKey : ");
                            strb.Append(profile.BrinerioKey);
                            strb.Append(Environment.NewLine);
                            strb.Append("\t\tTimestamp : ");
                            strb.Append(profile.timestamp);
                            strb.Append(Environment.NewLine);
                            strb.Append(System.Environment.NewLine);
                        }
                    }
                    // The commit happens only after every row was processed, so the deletes of
                    // this pass become permanent together.
                    transactionHandle.Commit();

                    if (strb.Length > 0)
                    {
                        this.FileLog(this.Text, new Exception("執行結果報告結果"), strb.ToString());
                    }
                }
                catch (Exception ex)
                {
                    // Any exception skips the commit: the user is told, the error is logged and
                    // every delete made in this pass is rolled back.
                    this.ShowMessageBox("無法自動幫您修復詞庫，請您再執行一次或聯絡系統管理人員", MessageBoxButtons.OK,
                            MessageBoxIcon.Hand);
                    this.FileLog("VerifierData", ex);
                    transactionHandle.Rollback();
                    return false;
                }

                // Rows whose delete failed keep the step from succeeding, so the version is not
                // recorded and the check is repeated at the next start.
                if (unrepairedCount > 0)
                {
                    this.ShowMessageBox("偵測 " + unrepairedCount + " 筆異常詞庫資料，但無法自動幫您修復，請查閱輸入法記錄檔",
                        MessageBoxButtons.OK, MessageBoxIcon.Hand);
                }
                else
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// 取得組態內容
        /// </summary>
        /// <param name="name">固定鍵內容</param>
        /// <param name="defaultValue">預設值內容</param>
        /// <returns>若無固定鍵則回應預設值，若有固定鍵則回應指定的內容</returns>
        private string GetConfiguration(string name, string defaultValue)
        {
            // Reading has a side effect: a missing key is written to the exe config with
            // defaultValue and saved, so later reads find it.
            Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            if (config.AppSettings.Settings[name] != null)
                return config.AppSettings.Settings[name].Value;
            else
            {
                config.AppSettings.Settings.Remove(name);
                config.AppSettings.Settings.Add(name, defaultValue);
                config.Save(ConfigurationSaveMode.Modified);
                // RefreshSection makes later ConfigurationManager.AppSettings reads return the
                // saved value instead of the copy already loaded.
                ConfigurationManager.RefreshSection("appSettings");
                return defaultValue;
            }
        }
        /// <summary>
        /// 設定組態內容
        /// </summary>
        /// <param name="name"></param>
        /// <param name="value"></param>
        private void setConfiguration(string name, string value)
        {
            // Opens the running exe's config file; save errors are not caught here and reach
            // tProcess_Elapsed's catch.
            Configuration config = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None);
            // Remove before Add keeps exactly one entry for the key, holding only the new value.
            config.AppSettings.Settings.Remove(name);
            config.AppSettings.Settings.Add(name, value);
            config.Save(ConfigurationSaveMode.Modified);
            ConfigurationManager.RefreshSection("appSettings");
        }

        /// <summary>
        /// 防止透過各種管道關閉
        /// </summary>
        private void SecurityDataVerifier_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e)
        {
            // Once processDone has set the flag, closing goes ahead without a prompt; before that,
            // the user is asked whether to abort.
            if (!this.m_forceCloseForm)
            {
                if (DialogResult.Yes == MessageBox.Show(this, "您是否確定要強制中斷?",
                    this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk))
                {
                    // A Yes answer goes through processDone, which sets the flag, stops the worker
                    // timer, logs an unfinished run and closes the form.
                    this.processDone(false);
                    e.Cancel = true;
                }
            }
        }

        private void SecurityDataVerifier_Shown(object sender, System.EventArgs e)
        {
            // Finishes a close that processDone postponed during Load with waitFrmLoaded=true,
            // e.g. when both databases were missing.
            if (this.m_forceCloseForm)
            {
                this.Close();
            }
        }
        /// <summary>
        /// 清除任何使用中的資源
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private System.ComponentModel.IContainer components;

        #region Windows 表單設計工具產生的程式碼
        /// <summary>
        /// 此為設計工具支援所必須的方法 - 請勿使用程式碼編輯器
        /// 修改這個方法的內容。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SecurityDataVerifier));
            this.progBarStatus = new System.Windows.Forms.ProgressBar();
            this.tProgress = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // progBarStatus
            // 
            this.progBarStatus.ForeColor = System.Drawing.Color.Blue;
            this.progBarStatus.Location = new System.Drawing.Point(-4, -2);
            this.progBarStatus.Name = "progBarStatus";
            this.progBarStatus.Size = new System.Drawing.Size(399, 20);
            this.progBarStatus.Step = 100;
            this.progBarStatus.Style = System.Windows.Forms.ProgressBarStyle.Marquee;
            this.progBarStatus.TabIndex = 0;
            // 
            // tProgress
            // 
            this.tProgress.Tick += new System.EventHandler(this.tProgress_Tick);
            // 
            // SecurityDataVerifier
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(393, 16);
            this.Controls.Add(this.progBarStatus);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SecurityDataVerifier";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "資料庫安全性掃描";
            this.TopMost = true;
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SecurityDataVerifier_FormClosing);
            this.Load += new System.EventHandler(this.SecurityDataVerifier_Load);
            this.Shown += new System.EventHandler(this.SecurityDataVerifier_Shown);
            this.ResumeLayout(false);

        }
        #endregion
        /// <summary>
        /// Names of the checks a profile row can fail; VerifierData appends them to the report one
        /// after another with no separator.
        /// </summary>
        private enum VerifierType
        {
            BrinerioKeyProblem = 0, DataVerifierProblem = 1
        }
    }
    /// <summary>
    /// A System.Timers.Timer that also carries the completion callback, so the Elapsed handler can
    /// reach it by casting its sender.
    /// </summary>
    public class ProcessTimer : System.Timers.Timer
    {
        private TimerProcessResult tpResult;
        public TimerProcessResult TProcessResult
        {
            get { return tpResult; }
            set { tpResult = value; }
        }
    }
    /// <summary>
    /// One running process as listed for the log; GetIMERunningInfo reads only TitleName and
    /// FilesName.
    /// </summary>
    internal struct ProcessDetail
    {
        public string PID;
        public string TitleName;
        public string FilesName;
        public ProcessDetail(string pid, string title, string file)
        {
            PID = pid;
            TitleName = title;
            FilesName = file;
        }
    }
}
