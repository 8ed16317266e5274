// Stands in for the maker's COM update component ProductUpdateCOM (DJProductUpdateCom /
// DJProductUpdateComClass), which Form_Main of IQ_ProductUpdate creates with New: only the
// members Form_Main calls. CheckProduct reads the update list at http://UpdateURL/Update.lst
// (the host part of UpdateURL is replaced by the environment variable PRODUCTUPDATECOM_HOST when
// it is set, e.g. 127.0.0.1:8000). Each line of the list names a file below UpdateURL, optionally
// followed by " REBOOT". Lines already in UpdateRecordFile are done; each new one is downloaded
// into TempDir, copied into InstallPath and appended to UpdateRecordFile.
// Returns "_OK", "_REBOOT" (a new line said REBOOT), "_NONE" (nothing new), "_TIMEOUT", or
// null when the list cannot be reached.
using System;
using System.IO;
using System.Linq;
using System.Net;

namespace ProductUpdateCOM
{
    public interface DJProductUpdateCom
    {
        string ProductID { get; set; }
        int LocalMachine { get; set; }
        string TempDir { get; set; }
        string UpdateRecordFile { get; set; }
        string UpdateURL { get; set; }
        string InstallPath { get; set; }
        string CheckProduct();
    }

    public class DJProductUpdateComClass : DJProductUpdateCom
    {
        public string ProductID { get; set; }
        public int LocalMachine { get; set; }
        public string TempDir { get; set; }
        public string UpdateRecordFile { get; set; }
        public string UpdateURL { get; set; }
        public string InstallPath { get; set; }

        public string CheckProduct()
        {
            string host = Environment.GetEnvironmentVariable("PRODUCTUPDATECOM_HOST");
            string url = UpdateURL;
            if (!string.IsNullOrEmpty(host))
                url = host + url.Substring(url.IndexOf('/'));
            url = "http://" + url + "/";
            try
            {
                string[] list = Get(url + "Update.lst?ProductID=" + Uri.EscapeDataString(ProductID ?? "")).Split('\n')
                    .Select(l => l.Trim()).Where(l => l.Length != 0).ToArray();
                string[] done = File.Exists(UpdateRecordFile) ? File.ReadAllLines(UpdateRecordFile) : new string[0];
                string[] todo = list.Where(l => !done.Contains(l)).ToArray();
                if (todo.Length == 0)
                    return "_NONE";
                foreach (string line in todo)
                {
                    string name = line.Split(' ')[0];
                    string temp = Path.Combine(TempDir, Path.GetFileName(name) + ".tmp");
                    File.WriteAllBytes(temp, new WebClient().DownloadData(url + name));
                    File.Copy(temp, Path.Combine(InstallPath, Path.GetFileName(name)), true);
                    File.Delete(temp);
                    File.AppendAllText(UpdateRecordFile, line + Environment.NewLine);
                }
                return todo.Any(l => l.EndsWith(" REBOOT", StringComparison.OrdinalIgnoreCase)) ? "_REBOOT" : "_OK";
            }
            catch (WebException ex) when (ex.Status == WebExceptionStatus.Timeout)
            {
                return "_TIMEOUT";
            }
            catch (WebException)
            {
                return null;
            }
        }

        private static string Get(string url)
        {
            WebRequest request = WebRequest.Create(url);
            request.Timeout = 30000;
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
                return reader.ReadToEnd();
        }
    }
}
