using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Windows.Forms;
using CSharpShareCode;

namespace ObriVex.Library
{
    /// <summary>
    /// Length and character rules for user dictionary entries. key is the phonetic spelling with
    /// syllables joined by '-'; pattern is the word.
    /// </summary>
    static class UserDicRuleProvider
    {
        /// <summary>
        /// Static and shared by all callers. It is reset at the start of each DataVerifier call, so
        /// read it right after that call.
        /// </summary>
        private static bool m_isLengthVerifierFail;

        /// <summary>
        /// 表示該 Validate 的結果是否因為長度不符合規範而產生的驗證不過
        /// </summary>
        public static bool IsLengthVerifierFail
        {
            get { return m_isLengthVerifierFail; }
            set { m_isLengthVerifierFail = value; }
        }

        /// <summary>
        /// 注音時，最長的sequence長度
        /// </summary>
        public const int USER_DIC_MAX_WORD_LENGTH = 6;
        /// <summary>
        /// 注音時，最長的bpmf長度
        /// </summary>
        public const int USER_DIC_MAX_BPMF_LENGTH = USER_DIC_MAX_WORD_LENGTH * 4 + 5;

        /// <summary>
        /// 判斷是否符合該詞庫規範
        /// </summary>
        /// <param name="key"></param>
        /// <param name="pattern"></param>
        /// <returns></returns>
        public static bool DataVerifier(String key, String pattern)
        {
            m_isLengthVerifierFail = false;

            // The key limit is 6 * 4 + 5 = 29 characters, room for six four-character syllables
            // joined by five '-'. The word limit is 6. A null argument throws here.
            if (key.Length > USER_DIC_MAX_BPMF_LENGTH || pattern.Length > USER_DIC_MAX_WORD_LENGTH)
            {
                m_isLengthVerifierFail = true;
                return false;
            }
   
            // Full-width spaces, ASCII spaces and tabs are removed before the emptiness test.
            // Whitespace-only input fails without setting the length flag.
            if (String.IsNullOrEmpty(key.Replace("　", "").Replace(" ", "").Replace("\t", "")) || String.IsNullOrEmpty(pattern.Replace("　", "").Replace(" ", "").Replace("\t", "")))
              return false;

            // The syllable count may not exceed the word length: "a-b-c" with a two-character word
            // fails. Fewer syllables pass.
            if (key.Split('-').Length > pattern.Length)
               return false;

            // Only the key is checked for single-byte characters; the word may contain them.
            if (FindAsciiChar(key))
                return false;

            return true;
        }

        /// <summary>
        /// 檢查字串中是否夾帶ASCII碼字元
        /// </summary>
        /// <param name="keyString">待檢查字串</param>
        /// <returns></returns>
        private static bool FindAsciiChar(string keyString)
        {
            int chAscii;
            
            foreach (char ch in keyString)
            {
                chAscii = Convert.ToInt32(ch);
                // Any code point from 0x00 to 0xFF other than '-' counts, so Latin-1 letters and
                // spaces are rejected along with ASCII.
                if (((chAscii >= 0x0000) && (chAscii <= 0x00ff)) && (ch != '-'))
                    return true;
            }
            return false;
        }
    }

    #region -- Utility -------------------------------------------------
    class Utility
    {
        /// <summary>
        /// 將匯入失敗的行數寫到log檔中
        /// </summary>
        /// <param name="actionName"> 執行動作名稱 </param>
        /// <param name="importSource"> 匯入來源檔 </param>
        /// <param name="successCount"> 匯入成功的筆數 </param>
        /// <param name="duplicateCount"> 重複匯入的筆數 </param>
        /// <param name="failedCount"> 匯入失敗的筆數 </param>
        /// <param name="errLineNums"> 錯誤發生的行數 </param>
        public void WriteToUserImportErrLog(string actionName
                                   , string importSource
                                   , int successCount
                                   , int duplicateCount
                                   , int failedCount
                                   , string errLineNums)
        {
            try
            {
                // The log is written next to the source, with its extension replaced by "_ImportLog.txt".
                // Passing false overwrites an earlier log of that name.
                using (StreamWriter _fileStreamWriter = new StreamWriter(Path.ChangeExtension(importSource, null) + "_ImportLog.txt", false, System.Text.Encoding.UTF8))
                {
                    _fileStreamWriter.WriteLine("執行動作:\t" + actionName);
                    _fileStreamWriter.WriteLine("檔案來源:\t" + importSource);
                    _fileStreamWriter.WriteLine("日期:\t\t" + DateTime.Now.ToShortDateString() + " " + DateTime.Now.ToShortTimeString());
                    _fileStreamWriter.WriteLine("描述:\t\t此次匯入" + successCount.ToString() +"筆成功、 "+ duplicateCount.ToString() +"筆重複、 "+ failedCount.ToString() +"筆失敗");
                    _fileStreamWriter.WriteLine("失敗行數為:\t第 " + errLineNums + "行");
                    _fileStreamWriter.WriteLine(" ");
                    _fileStreamWriter.WriteLine(" ");
                }
            }
            catch (Exception e)
            {
                FileLogController.WriteToErrLog("UserDicEditor.WriteToUserImportErrLog", e);
                // A write failure is logged and shown to the user, not thrown.
                MessageBox.Show(actionName + "錯誤記錄檔無法成功寫入到: " + Path.ChangeExtension(importSource, null) + "_ImportLog.txt" + "\n請稍候再試一次，謝謝。", "錯誤", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
    #endregion

    /// <summary>
    /// 目錄複製相關服務
    /// </summary>
    public static class DirectoryCopy
    {
        /// <summary>
        /// Copies a directory and the child subdirectories and files with the progress of the total process..
        /// </summary>
        /// <param name="SourcePath">The directory to be copied.</param>
        /// <param name="DestinationPath">The destination directory to copy files to.</param>
        /// <param name="overwriteexisting">true to ignore existing files in the destination; false otherwise.</param>
        /// <returns>true on success; false on failure.</returns>
        /// 
        public static bool CopyDirectory(string SourcePath, string DestinationPath, bool overwriteexisting)
        {
            bool ret = false;
            try
            {
                // The trailing backslash lets child paths be built by plain concatenation.
                SourcePath = SourcePath.EndsWith(@"\") ? SourcePath : SourcePath + @"\";
                DestinationPath = DestinationPath.EndsWith(@"\") ? DestinationPath : DestinationPath + @"\";

                // A missing source copies nothing and still returns true.
                if (Directory.Exists(SourcePath))
                {
                    if (Directory.Exists(DestinationPath) == false)
                        Directory.CreateDirectory(DestinationPath);

                    foreach (string fileName in Directory.GetFiles(SourcePath))
                    {
                        FileInfo fileInfo = new FileInfo(fileName);
                        // With overwriteexisting false, an existing target file makes CopyTo
                        // throw.
                        fileInfo.CopyTo(DestinationPath + fileInfo.Name, overwriteexisting);
                    }

                    foreach (string drc in Directory.GetDirectories(SourcePath))
                    {
                        DirectoryInfo drcInfo = new DirectoryInfo(drc);
                        if (CopyDirectory(drc, DestinationPath + drcInfo.Name, overwriteexisting) == false)
                            ret = false;
                    }
                }
                ret = true;
            }
            catch (Exception ex)
            {
                // Any failure reaches the caller as an exception rather than as a false return.
                throw ex;
            }
            return ret;
        }
    }
}
