using System;
using System.IO;
using System.Security.Principal;

namespace CSharpShareCode
{
    /// <summary>
    /// 產品的資料夾及使用者權限。
    /// </summary>
    public static class Go9
    {
        /// <summary>
        /// 使用者的資料目錄(ApplicationData\Going32)，結尾不含目錄分隔字元。
        /// </summary>
        public static string GetAppDataGoing32Dir()
        {
            return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Going32");
        }

        /// <summary>
        /// 安裝目錄：執行中程式所在的目錄，結尾不含目錄分隔字元。
        /// </summary>
        public static string GetGoing9InstallDir()
        {
            return AppDomain.CurrentDomain.BaseDirectory.TrimEnd('\\', '/');
        }

        /// <summary>
        /// 目前的使用者是否具有系統管理員權限。
        /// </summary>
        public static bool IsAdministrator()
        {
            return new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator);
        }
    }
}
