/*
 * Runs Go9ManualAddIme.exe under mono inside a throwaway world: a copied install folder, a temp
 * HOME and a Mono machine registry store chosen through MONO_REGISTRY_PATH. Go9World writes and
 * reads registry keys as folders holding values.xml. It also builds per-profile NTUSER.DAT hives
 * as zips of such folders, which the reg.exe copied into the install folder loads. Each test
 * creates a world and runs switches either with Run, which waits and returns the exit code, or
 * with StaysUp, for switches that leave a window open. It then asserts on registry values, hive
 * entries and files in the data folder, and Dispose removes the whole root.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using System.Xml.Linq;
using Xunit;

/// <summary>
/// A temp install folder (a copy of the program, CSharpShareCode, the DLL stand-ins, reg.exe and
/// Go9Preferences.exe), a temp HOME and a temp Mono machine store (MONO_REGISTRY_PATH), with
/// registry keys written the way Mono's emulation keeps them: a lower-case folder per key and
/// its values in values.xml.
/// </summary>
public sealed class Go9World : IDisposable
{
    /// <summary>
    /// Klid is the layout id the program is expected to add. KlidBytes is the Base64 text of the
    /// same id as it appears in a hot key's "Target IME" value.
    /// </summary>
    public const string Klid = "E0200404", KlidBytes = "BAQg4A=="; // 04 04 20 E0
    /// <summary>
    /// Everything lives under this one root, so Dispose can remove it with a single recursive
    /// delete.
    /// </summary>
    public readonly string Root = Path.Combine(Path.GetTempPath(), "go9test_" + Guid.NewGuid().ToString("N"));
    public string Install => Path.Combine(Root, "bin");
    public string Home => Path.Combine(Root, "home");
    public string DataDir => Path.Combine(Home, ".config", "Going32");
    public const string Preload = @"HKCU\Keyboard Layout\Preload";
    public const string ProfileList = @"HKLM\SOFTWARE\Microsoft\Windows NT\CurrentVersion\ProfileList";
    /// <summary>
    /// RunOnce names an entry inside a hive zip, so it is already lower-case with forward slashes
    /// rather than a registry path.
    /// </summary>
    public const string RunOnce = "software/microsoft/windows/currentversion/runonce/values.xml";

    public Go9World(bool layout = true)
    {
        // Files are copied from the test's own output folder. The lib*.so files go along so the
        // program finds them beside itself.
        string bin = Path.GetDirectoryName(typeof(Go9World).Assembly.Location);
        Directory.CreateDirectory(Install);
        foreach (string file in new[] { "Go9ManualAddIme.exe", "CSharpShareCode.dll", "reg.exe", "Go9Preferences.exe" }
            .Select(f => Path.Combine(bin, f)).Concat(Directory.GetFiles(bin, "lib*.so")))
            File.Copy(file, Path.Combine(Install, Path.GetFileName(file)));
        // Passing layout: false leaves out the Keyboard Layouts entry that names GOING9.IME, which
        // makes the program stop at its message.
        if (layout)
            Set(@"HKLM\SYSTEM\CurrentControlSet\Control\Keyboard Layouts\" + Klid, ("Ime File", "string", "GOING9.IME"));
        // Every world starts with a single Preload entry named "1".
        Set(Preload, ("1", "string", "00000404"));
    }

    string KeyDir(string key)
    {
        // Keys starting with HKLM go to the machine store under Root, and any other prefix goes to
        // the HOME user store. Substring(5) drops a four-letter hive name and its backslash. For
        // example, "HKCU\Keyboard Layout\Preload" becomes "keyboard layout/preload".
        string root = key.StartsWith("HKLM") ? Path.Combine(Root, "machine", "LocalMachine") : Path.Combine(Home, ".mono", "registry", "CurrentUser");
        return Path.Combine(root, key.Substring(5).ToLowerInvariant().Replace('\\', '/'));
    }

    /// <summary>
    /// Each call rewrites the whole values.xml, so any earlier value of that key is lost; callers
    /// must pass every value the key should keep.
    /// </summary>
    public void Set(string key, params (string name, string type, string text)[] values)
    {
        Directory.CreateDirectory(KeyDir(key));
        new XElement("values", values.Select(v => new XElement("value", new XAttribute("name", v.name), new XAttribute("type", v.type), v.text)))
            .Save(Path.Combine(KeyDir(key), "values.xml"));
    }

    /// <summary>
    /// Maps each value's name attribute to its text; two values with the same name would make
    /// ToDictionary throw.
    /// </summary>
    public static Dictionary<string, string> Values(string valuesXml) =>
        XElement.Parse(valuesXml).Elements("value").ToDictionary(v => (string)v.Attribute("name"), v => v.Value);

    public Dictionary<string, string> Get(string key) => Values(File.ReadAllText(Path.Combine(KeyDir(key), "values.xml")));

    /// <summary>A profile folder holding NTUSER.DAT: a zip of the given key folders, as reg.exe's stand-in loads it.</summary>
    public string Profile(string name, string sid, params (string path, string xml)[] keys)
    {
        // The key files are first laid out in a separate tree folder under Root. That tree is then
        // zipped as NTUSER.DAT inside the profile folder.
        string folder = Path.Combine(Root, "profiles", name), tree = Path.Combine(Root, "tree_" + name);
        Directory.CreateDirectory(folder);
        foreach (var k in keys)
        {
            Directory.CreateDirectory(Path.Combine(tree, Path.GetDirectoryName(k.path)));
            File.WriteAllText(Path.Combine(tree, k.path), k.xml);
        }
        ZipFile.CreateFromDirectory(tree, Path.Combine(folder, "NTUSER.DAT"));
        // With a null sid the profile isn't listed under ProfileList, so the caller has to
        // register its folder some other way.
        if (sid != null)
            Set(ProfileList + "\\" + sid, ("ProfileImagePath", "expand", folder));
        return folder;
    }

    public Dictionary<string, string> HiveValues(string folder)
    {
        // Reads only the RunOnce entry of the hive, parsed into a dictionary like any other
        // values.xml.
        using (ZipArchive zip = ZipFile.OpenRead(Path.Combine(folder, "NTUSER.DAT")))
        using (var reader = new StreamReader(zip.GetEntry(RunOnce).Open()))
            return Values(reader.ReadToEnd());
    }

    public Process Start(params string[] args)
    {
        // Standard output (reg.exe's success lines) is drained and dropped; errors still show.
        var info = new ProcessStartInfo("mono", "\"" + Path.Combine(Install, "Go9ManualAddIme.exe") + "\" " + string.Join(" ", args)) { UseShellExecute = false, RedirectStandardOutput = true };
        info.EnvironmentVariables["HOME"] = Home;
        info.EnvironmentVariables["MONO_REGISTRY_PATH"] = Path.Combine(Root, "machine");
        info.EnvironmentVariables["MONO_IOMAP"] = "all";
        // Putting Install first on PATH makes the program's reg.exe and Go9Preferences.exe calls
        // resolve to the copies in the install folder.
        info.EnvironmentVariables["PATH"] = Install + ":" + Environment.GetEnvironmentVariable("PATH");
        Process p = Process.Start(info);
        // The empty handler plus BeginOutputReadLine keep draining the redirected output, so the
        // child never blocks on a full pipe.
        p.OutputDataReceived += delegate { };
        p.BeginOutputReadLine();
        return p;
    }

    public int Run(params string[] args)
    {
        using (Process p = Start(args))
        {
            // A run that takes longer than 60 seconds fails the test instead of hanging it.
            Assert.True(p.WaitForExit(60000), "timed out: " + string.Join(" ", args));
            return p.ExitCode;
        }
    }

    /// <summary>Runs a switch that ends in a window or message box: true if it is still up 3 s after ready.</summary>
    public bool StaysUp(Func<bool> ready, params string[] args)
    {
        using (Process p = Start(args))
        {
            // Polls every 100 ms for up to 300 rounds, which is 30 s, until ready() holds or the
            // process has exited. After that it always waits 3 s more, and a process still alive
            // then is killed and counted as up.
            for (int i = 0; i < 300 && !ready() && !p.HasExited; i++) Thread.Sleep(100);
            Thread.Sleep(3000);
            bool up = !p.HasExited;
            if (up) p.Kill();
            return up;
        }
    }

    /// <summary>
    /// An IOException during the delete is swallowed, so a file still held open can't fail a test
    /// that already passed.
    /// </summary>
    public void Dispose() { try { Directory.Delete(Root, true); } catch (IOException) { } }
}

public class Go9ManualAddImeTests
{
    [Fact]
    public void NoSwitch_SetsQuickKey_StartsPreferences_AndShowsMainForm()
    {
        using (var w = new Go9World())
        {
            string prefLog = Path.Combine(w.DataDir, "Go9Preferences.log");
            // With no switch the program starts Go9Preferences.exe, whose log appearing in the
            // data folder is the ready signal; staying up means the main form is open.
            Assert.True(w.StaysUp(() => File.Exists(prefLog)));
            Assert.True(File.Exists(prefLog));
            // The quick key adds the layout as Preload "2", after the single "1" every world
            // starts with.
            Assert.Equal(Go9World.Klid, w.Get(Go9World.Preload)["2"]);
            var hotkey = w.Get(@"HKCU\Control Panel\Input Method\Hot Keys\00000100");
            Assert.Equal(Go9World.KlidBytes, hotkey["Target IME"]);
            Assert.Equal("BsAAAA==", hotkey["Key Modifiers"]); // 06 C0 00 00: Ctrl+Shift, either side
            Assert.Equal("MAAAAA==", hotkey["Virtual Key"]);   // VK_0
        }
    }

    [Fact]
    public void ReorderOnly_NumbersTheNewPreloadEntryAfterTheCount_AndAddsItOnce()
    {
        using (var w = new Go9World())
        {
            // Three entries already exist, so the new one must be numbered "4", one past the
            // count.
            w.Set(Go9World.Preload, ("1", "string", "00000404"), ("2", "string", "00000409"), ("3", "string", "E0010404"));
            // The first direct-switch hotkey already targets another layout, so the next free one is taken.
            w.Set(@"HKCU\Control Panel\Input Method\Hot Keys\00000100", ("Target IME", "bytearray", "CQQJBA=="));
            Assert.Equal(0, w.Run("/ReorderOnly"));
            // The second run must not add the layout again, so the count stays at four.
            Assert.Equal(0, w.Run("/ReorderOnly"));
            var preload = w.Get(Go9World.Preload);
            Assert.Equal(4, preload.Count);
            Assert.Equal(Go9World.Klid, preload["4"]);
            Assert.Equal(Go9World.KlidBytes, w.Get(@"HKCU\Control Panel\Input Method\Hot Keys\00000101")["Target IME"]);
            Assert.Equal("CQQJBA==", w.Get(@"HKCU\Control Panel\Input Method\Hot Keys\00000100")["Target IME"]);
            Assert.False(Directory.Exists(w.DataDir)); // stops before the data folder and the preferences program
        }
    }

    [Fact]
    public void SwitchesMatchExactly_AMiscasedOneFallsToTheDefaultPath()
    {
        using (var w = new Go9World())
        {
            string prefLog = Path.Combine(w.DataDir, "Go9Preferences.log");
            // "/reorderonly" isn't recognised, so the program takes the no-switch path and starts
            // the preferences program.
            Assert.True(w.StaysUp(() => File.Exists(prefLog), "/reorderonly"));
            Assert.True(File.Exists(prefLog));
        }
    }

    [Fact]
    public void WithoutTheImeLayout_StopsAtTheMessage_LeavingPreloadAlone()
    {
        using (var w = new Go9World(layout: false))
        {
            // ready is true at once, so this only checks that the process is still alive 3 s
            // later, held open by its message.
            Assert.True(w.StaysUp(() => true, "/ReorderOnly"));
            // Preload still holds only its starting entry.
            Assert.Single(w.Get(Go9World.Preload));
            Assert.False(Directory.Exists(w.DataDir));
        }
    }

    [Fact]
    public void DeployData_IsCopied_DeployedWithoutOverwriting_AndDeleted()
    {
        using (var w = new Go9World())
        {
            string source = Path.Combine(w.Root, "source"), deployData = Path.Combine(w.Install, "DeployData");
            Directory.CreateDirectory(source);
            File.WriteAllText(Path.Combine(source, "Profile.db"), "default");
            File.WriteAllText(Path.Combine(source, "phrase.db"), "phrases");
            Directory.CreateDirectory(w.DataDir);
            File.WriteAllText(Path.Combine(w.DataDir, "Profile.db"), "mine");

            Assert.Equal(0, w.Run("/CopyDeployData")); // no folder given: logged, nothing copied
            Assert.False(Directory.Exists(deployData));
            Assert.Contains("CopyDeployData", File.ReadAllText(Path.Combine(w.DataDir, "going9.log")));

            // With a folder given, its files are copied into DeployData inside the install folder.
            Assert.Equal(0, w.Run("/CopyDeployData", source));
            Assert.Equal("default", File.ReadAllText(Path.Combine(deployData, "Profile.db")));

            // Silent mode adds missing files but keeps the existing Profile.db. Unlike
            // /DeployProfiles, it leaves Preload alone.
            Assert.Equal(0, w.Run("/DeployProfiles_SilentMode"));
            Assert.Equal("mine", File.ReadAllText(Path.Combine(w.DataDir, "Profile.db")));
            Assert.Equal("phrases", File.ReadAllText(Path.Combine(w.DataDir, "phrase.db")));
            Assert.Single(w.Get(Go9World.Preload));

            // DeleteProfiles removes the deployed data files but keeps going9.log in the data
            // folder.
            Assert.Equal(0, w.Run("/DeleteProfiles"));
            Assert.False(File.Exists(Path.Combine(w.DataDir, "Profile.db")));
            Assert.False(File.Exists(Path.Combine(w.DataDir, "phrase.db")));
            Assert.True(File.Exists(Path.Combine(w.DataDir, "going9.log")));

            Assert.Equal(0, w.Run("/DeployProfiles")); // deploys, then sets the quick key
            Assert.Equal("default", File.ReadAllText(Path.Combine(w.DataDir, "Profile.db")));
            Assert.Equal(Go9World.Klid, w.Get(Go9World.Preload)["2"]);

            Assert.Equal(0, w.Run("/DeleteDeployData"));
            Assert.False(Directory.Exists(deployData));
        }
    }

    /// <summary>
    /// An unrelated RunOnce value that every hive operation must leave in place.
    /// </summary>
    const string OtherRunOnce = "<values><value name=\"Other\" type=\"string\">other.exe</value></values>";

    [Fact]
    public void RegGoing9Hive_SetsAndUnRegDeletesGoing9InEveryProfileHive()
    {
        using (var w = new Go9World())
        {
            // Two hives are found through their ProfileList SIDs. The third has no SID and is
            // found only through the ProfileList "Default" value set next.
            var hives = new[]
            {
                w.Profile("alice", "S-1-5-21-1-1001", (Go9World.RunOnce, OtherRunOnce)),
                w.Profile("bob", "S-1-5-21-1-1002", (Go9World.RunOnce, OtherRunOnce)),
                w.Profile("Default", null, (Go9World.RunOnce, OtherRunOnce)),
            };
            w.Set(Go9World.ProfileList, ("Default", "expand", hives[2]));
            // This SID points at a folder with no NTUSER.DAT, and the run must still exit with 0.
            w.Set(Go9World.ProfileList + @"\S-1-5-21-1-1003", ("ProfileImagePath", "expand", Path.Combine(w.Root, "nohive")));
            // A hive without Software\Microsoft\Windows\CurrentVersion is unloaded and left as it was.
            string noRunOnce = w.Profile("dave", "S-1-5-21-1-1004", ("software/classes/values.xml", OtherRunOnce));

            Assert.Equal(0, w.Run("/RegGoing9Hive"));
            foreach (string hive in hives)
            {
                // The Going9 value is the quoted program path, joined with a backslash as the
                // program builds it.
                Assert.Equal("\"" + w.Install + "\\Go9ManualAddIme.exe\"", w.HiveValues(hive)["Going9"]);
                Assert.Equal("other.exe", w.HiveValues(hive)["Other"]);
            }
            using (ZipArchive zip = ZipFile.OpenRead(Path.Combine(noRunOnce, "NTUSER.DAT")))
                Assert.Equal(new[] { "software/classes/values.xml" }, zip.Entries.Select(e => e.FullName).ToArray());
            // Hives are loaded under Users\going9hive in the machine store while they are edited;
            // that folder being gone shows the hive was unloaded.
            Assert.False(Directory.Exists(Path.Combine(w.Root, "machine", "Users", "going9hive"))); // unloaded

            // Unregistering removes only Going9 from each hive, so Other is the sole value left.
            Assert.Equal(0, w.Run("/UnRegGoing9Hive"));
            foreach (string hive in hives)
                Assert.Equal(new[] { "Other" }, w.HiveValues(hive).Keys.ToArray());
        }
    }

    [Fact]
    public void DeployRunOnce_SetsItsValue_AndUnDeployDeletesOnlyThatOne()
    {
        using (var w = new Go9World())
        {
            string alice = w.Profile("alice", "S-1-5-21-1-1001", (Go9World.RunOnce, OtherRunOnce));
            string app = "\"" + w.Install + "\\Go9ManualAddIme.exe\"";
            // Each DeployRunOnce switch writes its own value name, so both can coexist. Each
            // UnDeploy switch then removes only its own value.
            Assert.Equal(0, w.Run("/DeployRunOnce_ReorderOnly"));
            Assert.Equal(0, w.Run("/DeployRunOnce_Profiles"));
            Assert.Equal(app + " /ReorderOnly", w.HiveValues(alice)["Going9DeployReorderOnly"]);
            Assert.Equal(app + " /DeployProfiles", w.HiveValues(alice)["Going9DeployProfiles"]);

            Assert.Equal(0, w.Run("/UnDeployRunOnce_ReorderOnly"));
            Assert.Equal(new[] { "Going9DeployProfiles", "Other" }, w.HiveValues(alice).Keys.OrderBy(k => k).ToArray());
            Assert.Equal(0, w.Run("/UnDeployRunOnce_Profiles"));
            Assert.Equal(new[] { "Other" }, w.HiveValues(alice).Keys.ToArray());
        }
    }

    [Fact]
    public void UserAccessControlSwitches_StartAndReturnWithoutError()
    {
        // These switches are checked only for starting and exiting with 0.
        using (var w = new Go9World())
            foreach (string s in new[] { "/CleanVirtualStoreRegInfo", "/RestoreVirtualStoreRegInfo", "/SetACL_DB", "/SetACL_RegInfo", "/SetACL_UserProfiles" })
                Assert.Equal(0, w.Run(s));
    }
}
