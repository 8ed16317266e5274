using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using ObriVex;
using ObriVex.Library;
using CSharpShareCode;
using System.IO;

namespace BrinerioRSvrABackDB
{
    public partial class frmMain : Form
    {
        private string m_targetFolder;

        public delegate void SetLoadingFormReference(LoadingForm result);
        /// <summary>
        /// System.Timers.Timer that carries a callback receiving the waiting window once that
        /// window exists.
        /// </summary>
        public class LoadingTimer : System.Timers.Timer
        {
            private SetLoadingFormReference tpResult;
            public SetLoadingFormReference SetLoadingForm
            {
                get { return tpResult; }
                set { tpResult = value; }
            }
        }
        private LoadingTimer m_tLoadingTimer = new LoadingTimer();
        private volatile LoadingForm m_loadFrm;

        public string TargetFolder
        {
            get { return m_targetFolder; }
            set { m_targetFolder = value; }
        }

        public frmMain()
        {
            InitializeComponent();
        }

        #region 初始化設定
        private void changeUIText()
        {
            this.Text = PolicyLibrary.instance().getVersionTitle + "重新啟動伺服器";

        }
        #endregion

        /// <summary>
        /// All work runs in Load before the form is shown, in this order: stop the server, back up,
        /// scan the databases (the scan window, shown modally), restart, write the log, exit.
        /// </summary>
        private void frmMain_Load(object sender, EventArgs e)
        {
            changeUIText();
            StringBuilder logMsg = new StringBuilder();
            TargetFolder = CreateAppFolder();
            if (String.IsNullOrEmpty(TargetFolder))
            {
                logMsg.AppendLine("無法建立備份路徑，取消操作");
                Application.Exit();
                return;
            }

            #region Loading 動畫
            // After 1000 ms the timer fires on a thread-pool thread, which shows the waiting
            // window in its own message loop.
            m_tLoadingTimer.Interval = 1000;
            m_tLoadingTimer.Elapsed += m_tLoadingTimer_Elapsed;
            m_tLoadingTimer.SetLoadingForm += new SetLoadingFormReference(SetFrmLoadingReference);

            m_tLoadingTimer.Enabled = true;
            m_tLoadingTimer.Start();
            #endregion
            logMsg.AppendLine("掃描系統程序...");

            Go9ProcessController pc = new Go9ProcessController();
            List<ProcessDetail> serverProcessDetail = pc.getGoingServerRunningList();
            // The server is stopped before the backup, so the copied dictionary files are not held
            // open by it.
            if (serverProcessDetail.Count > 0)
            {
                logMsg.AppendLine("掃描系統程序，結束追音輸入法伺服器..");
                pc.KillProcess(serverProcessDetail);
            }
            // Counts the processes found, not the ones actually ended.
            logMsg.AppendLine("掃描系統程序完成，共發現" +serverProcessDetail.Count.ToString() +"程序");

            logMsg.AppendLine("開始備份使用者詞庫");
            if (ObriVex.Library.DirectoryCopy.CopyDirectory(Go9.GetAppDataGoing32Dir(), TargetFolder, true))
                logMsg.AppendLine("使用者詞庫備份完成");
            else
                logMsg.AppendLine("使用者詞庫備份失敗");

            SecurityDataVerifier sdv = new SecurityDataVerifier();
            sdv.ShowDialog();
            ExternalApplication.CallGo9IMEServer();
            // Still null if the timer has not fired, that is, when the work took under a second;
            // the timer is stopped so that it opens no window afterwards.
            m_tLoadingTimer.Stop();
            if (m_loadFrm != null)
                m_loadFrm.SetCloseFlag();

            // The log goes into the backup folder.
            WriteLog(TargetFolder, logMsg.ToString());
            Application.Exit();
        }

        private void WriteLog(string targetFolder, string message)
        {
            string path = Path.Combine(targetFolder, "log.txt");
            string title = PolicyLibrary.instance().getVersionTitle + "重新啟動伺服器";
            Exception ex = new Exception("");
            FileLogController.WriteErrLogToFolder(path, title, ex, new string[] { message });
        }

        private string CreateAppFolder()
        {
            // Daily root: "byBrinerioRSvrABackDB(yyyyMMdd)" appended directly to the dictionary
            // directory string. Each run gets a "yyyyMMdd_HHmmss" folder inside it.
            string targetId = Go9.GetAppDataGoing32Dir() + "byBrinerioRSvrABackDB" + DateTime.Now.ToString("(yyyyMMdd)");
            string targetFolder = Path.Combine(targetId, DateTime.Now.ToString("yyyyMMdd_HHmmss"));

            try
            {
                if (!Directory.Exists(targetId))
                    Directory.CreateDirectory(targetId);
                // An empty string tells the caller the folder could not be made.
                if (!Directory.Exists(targetId))
                    return "";
                if (!Directory.Exists(targetFolder))
                    Directory.CreateDirectory(targetFolder);
            }
            catch (System.Exception)
            {
                return "";
            }

            return targetFolder;
        }

        /// <summary>
        /// Loading 動畫
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void m_tLoadingTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // The timer is stopped first, so only one waiting window opens. Application.Run blocks
            // this thread until the window closes, and using disposes it afterwards. (Not ShowDialog:
            // under Mono a modal window disables the forms of every thread, so the scan window shown
            // meanwhile on the main thread could not close.)
            LoadingTimer tp = (LoadingTimer)sender;
            m_tLoadingTimer.Enabled = false;
            m_tLoadingTimer.Stop();
            using (LoadingForm result = new LoadingForm())
            {
                result.Text = PolicyLibrary.instance().getVersionTitle + "重新啟動伺服器，請稍候...";
                // Hands the window over before Application.Run, so the main flow can ask it to close.
                tp.SetLoadingForm(result);
                Application.Run(result);
            }
        }

        private void SetFrmLoadingReference(LoadingForm result)
        {
            m_loadFrm = result;
        }
    }
}
