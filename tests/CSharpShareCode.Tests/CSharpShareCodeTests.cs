/*
 * Covers CSharpShareCode's error log target folder, its folder helpers and a wrapper that runs an
 * OS mkdir. FileLogController.TargetFolder is static state shared by every test in the process.
 * The log test therefore resets it to empty in finally, which makes it fall back to
 * Go9.GetAppDataGoing32Dir().
 */
using System;
using System.IO;
using CSharpShareCode;
using Xunit;

public class CSharpShareCodeTests
{
    [Fact]
    public void ErrLogGoesToTheDataFolderUnlessATargetIsSet()
    {
        string target = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        try
        {
            FileLogController.TargetFolder = target;
            // The detail text has two lines. Each line is written on its own, with the same
            // full-width-space and tab padding the labels use, as the third assertion checks.
            FileLogController.WriteToErrLog("test.log", "Action", new Exception("boom"), "line1" + Environment.NewLine + "line2");
            string text = File.ReadAllText(Path.Combine(target, "test.log"));
            Assert.Contains("來源名稱　	:　Action", text);
            Assert.Contains("紀錄訊息　	: boom", text);
            Assert.Contains("　　　　　	 line1" + Environment.NewLine + "　　　　　	 line2", text);

            // Assigning an empty string isn't stored as empty; reading the property back gives the
            // app-data Going32 folder.
            FileLogController.TargetFolder = "";
            Assert.Equal(Go9.GetAppDataGoing32Dir(), FileLogController.TargetFolder);
        }
        finally
        {
            FileLogController.TargetFolder = "";
            Directory.Delete(target, true);
        }
    }

    [Fact]
    public void FoldersHaveNoTrailingSeparator()
    {
        Assert.EndsWith("Going32", Go9.GetAppDataGoing32Dir());
        // Appending a backslash and the dll name must give an existing file, which holds only when
        // the install folder ends without a separator.
        Assert.True(File.Exists(Go9.GetGoing9InstallDir() + "\\CSharpShareCode.dll"));
    }

    [Fact]
    public void MkDirRunsTheOsCommandAndWaits()
    {
        string folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        // The folder is passed in quotes so a path with spaces stays one argument. The directory
        // already exists when the call returns, so the wrapper waits for the command to end.
        ExternalApplication.CallOS_MkDirAp("\"" + folder + "\"");
        Assert.True(Directory.Exists(folder));
        Directory.Delete(folder);
    }
}
