/*
 * Exercises the BrinerioRSvrABackDB library through four entry points: the user-dictionary
 * verifier and its static length flag, a private dump rewrite reached by reflection, a recursive
 * directory copy, and the import error log. Each test builds its inputs under a GUID-named temp
 * folder so that runs can't collide. It then asserts on return values, thrown exceptions and file
 * contents.
 */
using System;
using System.IO;
using System.Reflection;
using ObriVex;
using ObriVex.Library;
using Xunit;

public class RuleTests
{
    /// <summary>
    /// Reads the static IsLengthVerifierFail flag right after the DataVerifier call it belongs to,
    /// because the next call changes it. In these cases only the two length limits set the flag.
    /// The syllable, ASCII and whitespace checks return false with the flag left clear.
    /// </summary>
    static void Verify(string key, string pattern, bool valid, bool lengthFail)
    {
        Assert.Equal(valid, UserDicRuleProvider.DataVerifier(key, pattern));
        Assert.Equal(lengthFail, UserDicRuleProvider.IsLengthVerifierFail);
    }

    [Fact]
    public void UserDicRuleProviderChecksLengthSyllablesWhitespaceAndSingleByteKeys()
    {
        Verify("ㄋㄧˇ-ㄏㄠˇ", "你好", true, false);
        Verify("ㄋㄧˇ", "你好abc", true, false);          // fewer syllables, ASCII in the word: allowed
        Verify("ㄋ-ㄏ-ㄇ", "你好", false, false);           // more syllables than characters
        Verify("ni-hao", "你好", false, false);             // ASCII in the key
        Verify("ㄋé", "你好", false, false);                // Latin-1 counts as single-byte too
        Verify("ㄋ", "　 \t", false, false);                // whitespace-only word
        // Seven characters is past the six-character word limit, so the result is false and the
        // flag is set too.
        Verify("ㄋ", "一二三四五六七", false, true);        // word over 6
        Verify(new string('ㄅ', 30), "你好", false, true);  // key over 6 * 4 + 5
        // Exactly 29 = 6 * 4 + 5 characters still passes, so the key limit is inclusive and 30 is
        // the first length rejected.
        Verify(new string('ㄅ', 29), "你好", true, false);
        // A null key isn't turned into a false result; the call throws NullReferenceException.
        Assert.Throws<NullReferenceException>(() => UserDicRuleProvider.DataVerifier(null, "你"));
    }

    [Fact]
    public void ReplaceRollback2CommitRewritesOnlyTheTrailingRollbacks()
    {
        // The file must be named dbDumptmp.sql. replaceRollback2Commit is a private instance
        // method, so it is found by reflection and invoked on a SecurityDataVerifier that is
        // disposed afterwards.
        string dir = Path.Combine(Path.GetTempPath(), "test_dump_" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string dump = Path.Combine(dir, "dbDumptmp.sql");
        string nl = Environment.NewLine;
        File.WriteAllText(dump, "BEGIN TRANSACTION;" + nl + "ROLLBACK; -- kept" + nl + nl + "INSERT INTO t VALUES(1);" + nl + "rollback; -- due to errors" + nl + nl);
        using (SecurityDataVerifier sdv = new SecurityDataVerifier())
            typeof(SecurityDataVerifier).GetMethod("replaceRollback2Commit", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(sdv, new object[] { new FileInfo(dump) });
        // In the result, blank lines are dropped and the first ROLLBACK line stays as written. The
        // trailing lowercase rollback with its comment becomes a bare COMMIT; with no newline
        // after it.
        Assert.Equal("BEGIN TRANSACTION;" + nl + "ROLLBACK; -- kept" + nl + "INSERT INTO t VALUES(1);" + nl + "COMMIT;", File.ReadAllText(dump));
    }

    [Fact]
    public void DirectoryCopyCopiesTheTreeAndThrowsOnAnExistingFileWithoutOverwrite()
    {
        string root = Path.Combine(Path.GetTempPath(), "test_copy_" + Guid.NewGuid().ToString("N"));
        string src = Path.Combine(root, "src"), dst = Path.Combine(root, "dst");
        Directory.CreateDirectory(Path.Combine(src, "sub"));
        File.WriteAllText(Path.Combine(src, "a.txt"), "a");
        File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "b");

        // With overwrite off, the copy into a missing destination succeeds and recreates the sub
        // folder with its file.
        Assert.True(DirectoryCopy.CopyDirectory(src, dst, false));
        Assert.Equal("a", File.ReadAllText(Path.Combine(dst, "a.txt")));
        Assert.Equal("b", File.ReadAllText(Path.Combine(dst, "sub", "b.txt")));
        File.WriteAllText(Path.Combine(src, "a.txt"), "a2");
        // Once a.txt exists in the destination, overwrite true replaces its content with the newer
        // source.
        Assert.True(DirectoryCopy.CopyDirectory(src, dst, true));
        Assert.Equal("a2", File.ReadAllText(Path.Combine(dst, "a.txt")));
        // With overwrite false, an existing destination file makes the copy throw IOException
        // rather than return false.
        Assert.Throws<IOException>(() => DirectoryCopy.CopyDirectory(src, dst, false));
        // A missing source copies nothing and still reports success.
        Assert.True(DirectoryCopy.CopyDirectory(Path.Combine(root, "none"), Path.Combine(root, "none2"), false));
        // A missing source doesn't create the destination folder.
        Assert.False(Directory.Exists(Path.Combine(root, "none2")));
    }

    [Fact]
    public void ImportLogGoesBesideTheSourceFileAndLeavesItAlone()
    {
        string dir = Path.Combine(Path.GetTempPath(), "test_import_" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string source = Path.Combine(dir, "words.csv");
        File.WriteAllText(source, "ㄋㄧˇ-ㄏㄠˇ,你好");
        // The log is named after the source file, with "_ImportLog.txt" in place of ".csv", and is
        // written into the same folder. The source content must come back unchanged.
        new Utility().WriteToUserImportErrLog("匯入", source, 1, 0, 1, "2");
        Assert.Equal("ㄋㄧˇ-ㄏㄠˇ,你好", File.ReadAllText(source));
        Assert.Contains("此次匯入1筆成功", File.ReadAllText(Path.Combine(dir, "words_ImportLog.txt")));
    }
}
