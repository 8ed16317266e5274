/*
 * Writes embedded resources of the running assembly out to a file. Every manifest resource whose
 * name contains resSource, case-insensitively, is streamed in 4096-byte blocks to tarFileName,
 * after any existing file there is deleted. When several names match, each one overwrites the same
 * target, so the last match wins. A resource whose target cannot be deleted is skipped.
 */
using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace ObriVex
{
    class ResourceTools
    {
        /// <summary>
        /// res通常指元件中某個資料夾名稱，可把該資料夾中的元件輸出到指定資料夾
        /// </summary>
        /// <param name="resSource">來源資料夾名稱</param>
        /// <param name="tarFileName">目標路徑(含檔案名稱)</param>
        public static void RecreateExecutableResources(string resSource, string tarFileName)
        {
            Assembly asm = Assembly.GetExecutingAssembly();

            string[] resList = asm.GetManifestResourceNames();
            foreach (string resName in resList)
            {
                if (resName.ToLower().IndexOf(resSource.ToLower()) >= 0)
                {
                    FileInfo tarFileInfo = new FileInfo(tarFileName);
                    
                    try
                    {
                        if (tarFileInfo.Exists)
                            tarFileInfo.Delete();
                    }
                    catch (Exception)
                    {
                        // A locked or protected target skips this resource instead of failing the
                        // whole call.
                        continue;
                    }

                    // OpenWrite does not truncate an existing file, so without the delete above a
                    // shorter resource would leave old trailing bytes.
                    using (FileStream fs = tarFileInfo.OpenWrite())
                    {
                        using (Stream myStream = asm.GetManifestResourceStream(resName))
                        {
                            byte[] buf = new byte[4096];
                            int len;
                            while ((len = myStream.Read(buf, 0, 4096)) > 0)
                                fs.Write(buf, 0, len);
                            fs.Close();
                            myStream.Close();
                        }
                    }
                }
            }
        }
    }
}
