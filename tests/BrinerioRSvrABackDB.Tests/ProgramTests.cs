using System;
using System.Data.SQLite;
using System.Diagnostics;
using System.IO;
using System.Linq;
using ObriVex;
using Xunit;

/// <summary>
/// Runs bin/BrinerioRSvrABackDB.exe as a user does, from a temporary copy of the install folder
/// (so its .config starts clean) with a temporary HOME, beside a running stand-in server.
/// </summary>
public class ProgramTests
{
    static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;

    static string TempDir(string name)
    {
        string dir = Path.Combine(Path.GetTempPath(), "test_" + name + "_" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        return dir;
    }

    static string Install()
    {
        string dir = TempDir("install");
        foreach (string f in Directory.GetFiles(Bin))
        {
            string name = Path.GetFileName(f);
            if (name.EndsWith(".dll") || name.EndsWith(".so") || name == "BrinerioRSvrABackDB.exe" || name == "goimeserver.exe")
                File.Copy(f, Path.Combine(dir, name));
        }
        return dir;
    }

    /// <summary>Starts the server from the install folder, runs the program, returns the restarted server.</summary>
    static Process RunWithServer(string install, string home, bool answerDialogs = false)
    {
        using (Process server = Process.Start(Path.Combine(install, "goimeserver.exe")))
        {
            ProcessStartInfo psi = new ProcessStartInfo(Path.Combine(install, "BrinerioRSvrABackDB.exe")) { UseShellExecute = false };
            psi.EnvironmentVariables["HOME"] = home;
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process p = Process.Start(psi))
            {
                // A message box is answered with Return (the tests run under Xvfb).
                for (int i = 0; answerDialogs && i < 30 && !p.WaitForExit(2000); i++)
                    Process.Start("xdotool", "key Return").WaitForExit();
                Assert.True(p.WaitForExit(60000));
            }
            Assert.True(server.WaitForExit(5000));
        }
        return new Go9ProcessController().getGoingServerRunningList()
            .Select(d => Process.GetProcessById(int.Parse(d.PID)))
            .Single(p => p.MainModule.FileName.StartsWith(install));
    }

    static string Query(string db, string sql)
    {
        using (SQLiteConnection c = new SQLiteConnection("Data Source=" + db))
        {
            c.Open();
            using (SQLiteCommand cmd = new SQLiteCommand(sql, c))
            using (SQLiteDataReader r = cmd.ExecuteReader())
            {
                string result = "";
                while (r.Read())
                    result += (result.Length > 0 ? "," : "") + Convert.ToString(r.GetValue(0));
                return result;
            }
        }
    }

    [Fact]
    public void RestartsTheServerAndBacksUpTheDataFolder()
    {
        string install = Install(), home = TempDir("home");
        string data = Path.Combine(home, ".config", "Going32");
        Directory.CreateDirectory(Path.Combine(data, "sub"));
        File.WriteAllText(Path.Combine(data, "sub", "user.txt"), "詞");

        using (Process restarted = RunWithServer(install, home))
            restarted.Kill();

        string backup = Directory.GetDirectories(data + "byBrinerioRSvrABackDB" + DateTime.Now.ToString("(yyyyMMdd)")).Single();
        Assert.Equal("詞", File.ReadAllText(Path.Combine(backup, "sub", "user.txt")));
        string log = File.ReadAllText(Path.Combine(backup, "log.txt"));
        Assert.Contains("結束追音輸入法伺服器", log);
        Assert.Contains("掃描系統程序完成，共發現", log);
        Assert.Contains("使用者詞庫備份完成", log);
        // No database: the scan closes at once and says so.
        string sdvLog = File.ReadAllText(Directory.GetFiles(data, "SDVerifierLog*").Single());
        Assert.Contains("找不到詞庫資料庫", sdvLog);
        Assert.Contains("未完成或中斷執行", sdvLog);
        Directory.Delete(install, true);
        Directory.Delete(home, true);
    }

    [Fact]
    public void ScanRepairsTheDamagedDatabaseAndDropsBadEntries()
    {
        string install = Install(), home = TempDir("home");
        string data = Path.Combine(home, ".config", "Going32");
        Directory.CreateDirectory(data);
        string profile = Path.Combine(data, "Profile.db"), phrase = Path.Combine(data, "phrase.db");
        Query(profile, "CREATE TABLE Profile (keystrokes TEXT NOT NULL, pattern TEXT NOT NULL, BrinerioKey TEXT, timestamp INTEGER NOT NULL DEFAULT 0, isTemporary INTEGER NOT NULL DEFAULT 0);" +
            "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i+1 FROM n WHERE i<300) INSERT INTO Profile SELECT 'ㄋㄧˇ-ㄏㄠˇ', '你好'||i, 'ㄋㄏ', 100+i, 0 FROM n;" +
            "INSERT INTO Profile VALUES('ni-hao','你好','ㄋㄏ',1,0), ('ㄋㄧˇ','一二三四五六七','ㄋ',2,0), ('ㄋㄧˇ-ㄏㄠˇ-ㄇㄚ','你好','ㄋㄏㄇ',3,0)," +
            "('ㄋㄧˇ','你',NULL,4,0), ('ㄊㄧˊ','　','ㄊ',5,1), ('ㄊㄧˊ','題','ㄊ',6,1);");
        Query(phrase, "CREATE TABLE phrase(shortcut TEXT, content TEXT);" +
            "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i+1 FROM n WHERE i<400) INSERT INTO phrase SELECT 'k'||i, printf('%0100d', i) FROM n;" +
            "CREATE INDEX phraseIndex ON phrase(shortcut);");
        using (FileStream f = File.OpenWrite(phrase))
        {
            f.Seek(4 * 4096, SeekOrigin.Begin); // the header of a table page in the middle
            f.Write(Enumerable.Repeat((byte)0xff, 64).ToArray(), 0, 64);
        }
        Assert.Throws<SQLiteException>(() => Query(phrase, "SELECT max(content) FROM phrase"));
        byte[] damaged = File.ReadAllBytes(phrase);
        File.WriteAllText(Path.Combine(data, "SearchTypingDataZH.db"), "");

        using (Process restarted = RunWithServer(install, home))
            restarted.Kill();

        Assert.Contains("<add key=\"SECURITY_VERSION\" value=\"2012.1101.18\" />", File.ReadAllText(Path.Combine(install, "BrinerioRSvrABackDB.exe.config")));
        Assert.Equal("ok", Query(phrase, "pragma integrity_check"));
        int salvaged = int.Parse(Query(phrase, "SELECT count(*) FROM phrase"));
        Assert.InRange(salvaged, 300, 399);
        Assert.Equal("ㄊㄧˊ/題", Query(profile, "SELECT keystrokes||'/'||pattern FROM Profile WHERE timestamp < 100"));
        Assert.Equal("300", Query(profile, "SELECT count(*) FROM Profile WHERE timestamp > 100"));
        Assert.Equal("ProfileIndex", Query(profile, "SELECT name FROM sqlite_master WHERE type = 'index'"));
        Assert.Equal(new[] { "Profile.db", "phrase.db" }, Directory.GetFiles(data, "*.*").Select(Path.GetFileName).Where(n => !n.StartsWith("SDVerifierLog")).OrderBy(n => n, StringComparer.Ordinal));
        Assert.False(File.Exists(Path.Combine(install, "sqlite3.exe")));
        Assert.Equal(damaged, File.ReadAllBytes(Path.Combine(Directory.GetDirectories(Path.Combine(home, ".config"), "Going32byBrinerioDBRepair*").Single(), "phrase.db")));
        string sdvLog = File.ReadAllText(Directory.GetFiles(data, "SDVerifierLog*").Single());
        Assert.Contains("[修復]修復完成!!", sdvLog);
        Assert.Contains("BrinerioKeyProblem", sdvLog);
        Assert.Contains("Keystrokes : ni-hao", sdvLog);
        Assert.Contains("成功執行完成", sdvLog);
        Directory.Delete(install, true);
        Directory.Delete(home, true);
    }

    [Theory]
    [InlineData(", isTemporary INTEGER NOT NULL DEFAULT 0", "CREATE TRIGGER keep BEFORE DELETE ON Profile BEGIN SELECT RAISE(ABORT, 'kept'); END;")] // the delete fails
    [InlineData("", "")] // a table without isTemporary: the scan's query throws
    public void ScanThatLeavesABadEntryFailsAndIsNotRecorded(string isTemporary, string trigger)
    {
        string install = Install(), home = TempDir("home");
        string data = Path.Combine(home, ".config", "Going32"), profile = Path.Combine(data, "Profile.db");
        Directory.CreateDirectory(data);
        Query(profile, "CREATE TABLE Profile (keystrokes TEXT NOT NULL, pattern TEXT NOT NULL, BrinerioKey TEXT, timestamp INTEGER NOT NULL DEFAULT 0" + isTemporary + ");" +
            "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i+1 FROM n WHERE i<300) INSERT INTO Profile (keystrokes, pattern, BrinerioKey, timestamp) SELECT 'ㄋㄧˇ-ㄏㄠˇ', '你好'||i, 'ㄋㄏ', 100+i FROM n;" +
            "INSERT INTO Profile (keystrokes, pattern, BrinerioKey, timestamp) VALUES('ㄋㄧˇ', '你', NULL, 4);" + trigger);

        using (Process restarted = RunWithServer(install, home, true))
            restarted.Kill();

        Assert.DoesNotContain("value=\"2012.1101.18\"", File.ReadAllText(Path.Combine(install, "BrinerioRSvrABackDB.exe.config")));
        Assert.Equal("301", Query(profile, "SELECT count(*) FROM Profile"));
        string sdvLog = File.ReadAllText(Directory.GetFiles(data, "SDVerifierLog*").Single());
        Assert.DoesNotContain("成功修復", sdvLog);
        Assert.Contains("未完成或中斷執行", sdvLog);
        Directory.Delete(install, true);
        Directory.Delete(home, true);
    }

    [Fact]
    public void ProcessListFindsTheNativeServerAndKillProcessEndsIt()
    {
        Go9ProcessController pc = new Go9ProcessController();
        using (Process server = Process.Start(Path.Combine(Bin, "goimeserver.exe")))
        {
            ProcessDetail found = pc.getGoingServerRunningList().Single(d => d.PID == server.Id.ToString());
            Assert.Equal("goimeserver.exe", found.FilesName);
            Assert.True(pc.haveGoingServerRunning());
            Assert.True(pc.KillProcess(new System.Collections.Generic.List<ProcessDetail> { found }));
            Assert.True(server.WaitForExit(5000));
            Assert.False(pc.KillProcess(server.Id));
        }
    }
}
