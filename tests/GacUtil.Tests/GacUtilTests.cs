/*
 * Runs GacUtil.exe as a child process with GOING_GAC_DIR pointing at a temp cache folder, then
 * checks exit codes, console output and the folder layout. xUnit creates a new instance for each
 * test, so each test gets its own cache path, and Dispose deletes it.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

// Runs bin/GacUtil.exe as a user does, with the Fusion stand-in's cache in a temporary folder.
public class GacUtilTests : IDisposable
{
    private readonly string cache = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
    /// <summary>
    /// The test assembly itself is what gets installed. Its cache entry is a folder named after the
    /// assembly that holds a copy of the dll.
    /// </summary>
    private readonly string assembly = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GacUtil.Tests.dll");

    private int Run(string arguments, out string output)
    {
        ProcessStartInfo info = new ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GacUtil.exe"), arguments);
        info.UseShellExecute = false;
        info.RedirectStandardOutput = true;
        info.EnvironmentVariables["GOING_GAC_DIR"] = cache;
        using (Process process = Process.Start(info))
        {
            // Output is read to its end before WaitForExit, so a full output pipe can't stall the
            // child while the test waits.
            output = process.StandardOutput.ReadToEnd();
            process.WaitForExit();
            return process.ExitCode;
        }
    }

    [Fact]
    public void InstallCopiesTheManifestIntoTheCache()
    {
        string output;
        // Install accepts both "/i" and "install", and uninstall accepts "-u" and "uninstall"; the
        // tests use both spellings.
        Assert.Equal(0, Run("/i \"" + assembly + "\"", out output));
        Assert.True(File.Exists(Path.Combine(cache, "GacUtil.Tests", "GacUtil.Tests.dll")));
    }

    [Fact]
    public void UninstallRemovesByNameAndFailsWhenNotInstalled()
    {
        string output;
        Run("install \"" + assembly + "\"", out output);
        Assert.Equal(0, Run("-u \"" + assembly + "\"", out output));
        Assert.False(Directory.Exists(Path.Combine(cache, "GacUtil.Tests")));

        // A second uninstall, after the folder is gone, returns nonzero and prints the failure
        // line.
        Assert.NotEqual(0, Run("uninstall \"" + assembly + "\"", out output));
        Assert.Contains("Install or Uninstall Fail!!", output);
    }

    [Fact]
    public void BadArgumentsOrAMissingFileShowTheHelp()
    {
        string output;
        // An unknown switch exits with 1 and the output starts with the usage text. A missing file
        // exits with 1 too, printing the not-found line and then the usage.
        Assert.Equal(1, Run("/x \"" + assembly + "\"", out output));
        Assert.StartsWith("Usage: gacutil.exe", output);
        Assert.Equal(1, Run("/i missing.dll", out output));
        Assert.Contains("File Not Found : missing.dll", output);
        Assert.Contains("Usage: gacutil.exe", output);
    }

    public void Dispose()
    {
        if (Directory.Exists(cache)) Directory.Delete(cache, true);
    }
}
