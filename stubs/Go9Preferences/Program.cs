// Stand-in for the product's preferences program (Go9Preferences.exe), which is not part of this
// repository. It only records that it was started, one line appended to
// ApplicationData\Going32\Go9Preferences.log (under Mono $HOME/.config/Going32), and exits.
using System;
using System.IO;

static class Go9Preferences
{
    static void Main(string[] args)
    {
        string folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Going32");
        Directory.CreateDirectory(folder);
        File.AppendAllText(Path.Combine(folder, "Go9Preferences.log"),
            DateTime.Now.ToString("s") + " Go9Preferences started " + string.Join(" ", args) + Environment.NewLine);
    }
}
