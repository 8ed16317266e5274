/*
 * Appends formatted error records to UTF-8 log files and opens log files through Process.Start.
 * Paths come from TargetFolder, which falls back to the folder returned by
 * Go9.GetAppDataGoing32Dir() while no folder has been assigned. GetGoing9ErrorLogPath creates that
 * folder when it is missing and joins a file name onto it. The WriteToErrLog overloads pass their
 * arguments down one level at a time. The two-argument form adds a single empty message, the next
 * form adds the file name "going9.log", and the four-argument form resolves the full path and
 * hands it to WriteErrLogToFolder. WriteErrLogToFolder writes the record and discards any
 * exception raised while writing.
 */
using System;
using System.Text;
using System.IO;
using System.Diagnostics;

namespace CSharpShareCode
{
    /// <summary>
    /// FileLog的寫入及檔案控制class。
    /// </summary>
    public class FileLogController
    {
        /// <summary>
        /// FileLog存取路徑。
        /// 預設為User的AppData目錄。
        /// 如果有指定，則會存取在指定的位置。
        /// </summary>
        public static string TargetFolder
	    {
		    get
            {
                // An empty string counts as unset in the same way as null, so assigning "" brings
                // back the default folder.
                if (String.IsNullOrEmpty(m_targetFolder))
                {
                    return Go9.GetAppDataGoing32Dir();
                }
                return m_targetFolder; 
            }
		    set
            {
                m_targetFolder = value;
            }
	    }

        /// <summary>
        /// The field starts empty, so TargetFolder returns the default folder until a non-empty
        /// path is assigned.
        /// </summary>
        private static string m_targetFolder = "";

        private static string GetGoing9ErrorLogPath(string fileName)
        {
            string err_folder_path = TargetFolder;
            // A failure to create the folder is ignored and the combined path is still returned,
            // so the later write or open meets the missing folder on its own.
            try 
	        {	        
		        if (!Directory.Exists(err_folder_path))
                {
                    Directory.CreateDirectory(err_folder_path);
                }
	        }
	        catch 
	        {
	        }
                     
            return Path.Combine(err_folder_path, fileName);
        }
         
        /// <summary>
        /// 開啟Log檔案。
        /// </summary>
        public static void OpenLogFile()
        {
            // This uses the same file name as the two- and three-argument WriteToErrLog overloads,
            // so it opens the file those overloads write to.
            OpenLogFile("going9.log");
        }

        /// <summary>
        /// 開啟Log檔案(於預設編輯器中)。
        /// </summary>
        /// <param name="fileName">檔名。</param>
        public static void OpenLogFile(string fileName)
        {
            // There is no existence check here, and any exception from Process.Start reaches the
            // caller.
            Process.Start(GetGoing9ErrorLogPath(fileName));
        }

        /// <summary>
        /// 開啟Log檔案(於預設編輯器中)。
        /// </summary>
        /// <param name="filePath">檔案路徑。</param>
        public static void OpenTargetFolderLogFile(string filePath)
        {
            // The path is used exactly as given and does not go through TargetFolder.
            Process.Start(filePath);
        }

        /// <summary>
        /// 寫入Error紀錄到Log檔。
        /// </summary>
        /// <param name="actionName">動作名稱。</param>
        /// <param name="errException">錯誤發生時產生的Exception物件。</param>
        public static void WriteToErrLog(string actionName, Exception errException)
        {
            //使用重載版本。
            WriteToErrLog(actionName, errException, new string[] { "" });
        }

        /// <summary>
        /// 寫入Error紀錄到Log檔。
        /// </summary>
        /// <param name="actionName">動作名稱。</param>
        /// <param name="errException">錯誤發生時產生的Exception物件。</param>
        /// <param name="logMessage">Log訊息。</param>
        public static void WriteToErrLog(string actionName, Exception errException, params String[] logMessage)
        {
            //使用重載版本。
            WriteToErrLog("going9.log", actionName, errException, logMessage);
        }

        /// <summary>
        /// 寫入Error紀錄到Log檔。
        /// </summary>
        /// <param name="logFilePath">儲存目標檔案路徑。</param>
        /// <param name="actionName">動作名稱。</param>
        /// <param name="errException">錯誤發生時產生的Exception物件。</param>
        /// <param name="logMessage">Log訊息。</param>
        public static void WriteErrLogToFolder(string logFilePath, string actionName, Exception errException, params String[] logMessage)
        {
             
            // A null errException fails on its first use below and is swallowed by the catch, so
            // the record is simply lost.
            try
            {
                // logFilePath is the log file's full path, not its folder. Only its parent
                // directory is checked, and if that directory is missing the record is dropped
                // without creating it.
                if (!Directory.Exists(Path.GetDirectoryName(logFilePath)))
                    return;

                // With append set to true, the record is added to the end of an existing file, or
                // the file is created if it does not exist.
                using (StreamWriter errWriter = new StreamWriter(logFilePath, true, Encoding.UTF8))
                {
                    errWriter.WriteLine("來源名稱　	:　" + actionName);
                    // The date and time use the current culture's short formats, so the timestamp
                    // layout depends on the machine's regional settings.
                    errWriter.WriteLine("紀錄日期　	: " + DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString());
                    errWriter.WriteLine("使用者名稱	: " + System.Environment.UserName);
                    // The message and stack-trace lines are left out when they are empty; an
                    // exception that was created but never thrown has a null StackTrace, so its
                    // record has no trace line.
                    if (!String.IsNullOrEmpty(errException.Message))
                        errWriter.WriteLine("紀錄訊息　	: " + errException.Message);
                    if (!String.IsNullOrEmpty(errException.StackTrace))
                        errWriter.WriteLine("堆疊追蹤　	: " + errException.StackTrace);
                    // Source is written even when it is null, which leaves a line holding only the
                    // label.
                    errWriter.WriteLine("紀錄來源　	: " + errException.Source);
                    errWriter.WriteLine("(詳細資訊如下)");

                    //logMessage會使用換行傳入多個相關訊息。
                    //因此需要將一個換行加上整體縮排。
                    string tempMessage;

                    // The two-argument overload passes a single empty string, which still produces
                    // one line containing only the indent.
                    foreach (string item in logMessage)
                    {
                        // A null entry throws on Replace and the catch ends the record there;
                        // disposing the writer flushes what was already written, so the file keeps
                        // a partial record without the separator line.
                        tempMessage = item;
                        // For example, "a" + NewLine + "b" becomes indent+"a", NewLine, indent+"b"
                        // once the next line has also added the indent at the start.
                        tempMessage = tempMessage.Replace(System.Environment.NewLine, System.Environment.NewLine + "　　　　　	 ");
                        //把第一行也加上訊息
                        tempMessage = tempMessage.Insert(0, "　　　　　	 ");
                        errWriter.WriteLine(tempMessage);
                    }

                    // Every complete record ends with this separator followed by a blank line.
                    errWriter.WriteLine("=====================================================================");
                    errWriter.WriteLine("");
                }
            }
            catch
            {//寫入記錄時，如有錯誤，不予處理。
            }
        }

        /// <summary>
        /// 寫入Error紀錄到Log檔。
        /// </summary>
        /// <param name="targetLogName">目標寫入的Log Name。</param>
        /// <param name="actionName">動作名稱。</param>
        /// <param name="errException">錯誤發生時產生的Exception物件。</param>
        /// <param name="logMessage">Log訊息。</param>
        public static void WriteToErrLog(string targetLogName, string actionName, Exception errException, params String[] logMessage)
        {
            // The file name is joined onto TargetFolder, which is created if missing, so this path
            // differs from a direct call to WriteErrLogToFolder, which never creates folders.
            WriteErrLogToFolder(GetGoing9ErrorLogPath(targetLogName), actionName, errException, logMessage);
        }
    }
}
