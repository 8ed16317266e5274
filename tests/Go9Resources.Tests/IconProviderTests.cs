/*
 * Tests how IconProvider parses status-item order strings, composes the status bar and caches
 * icons, using skins generated on the fly. MakeSkin paints one solid 27x27 PNG per name in Files
 * into a fresh skin folder under the install folder. It also adds flat links named with
 * backslashes so libgdiplus can open Windows-style paths, and RemoveSkin undoes both. The pixel
 * checks then identify each drawn icon by its colour.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using CSharpShareCode;
using Go9Resources;
using Xunit;
using SI = Go9Resources.IconProvider.StatusItem;
using Info = Go9Resources.IconProvider.StatusBarIconInfo;

public class IconProviderTests
{
    static readonly string Bin = Go9.GetGoing9InstallDir();
    /// <summary>
    /// Colors[i] paints Files[i], so both arrays must keep the same length and order. In the bar
    /// checks, item n shows as Colors[n], for example item 3 as Yellow.
    /// </summary>
    static readonly Color[] Colors = { Color.Red, Color.Green, Color.Blue, Color.Yellow, Color.Purple, Color.Cyan, Color.Brown, Color.Gray, Color.Orange, Color.Black };
    static readonly string[] Files = { "NewLogo", "NewCH", "NewHalf", "NewTrad", "NewSymbol", "NewTTSDoc", "NewShortCode", "NewZhuyin", "NewOption", "NewBackground" };

    // Installs a skin as the README says: bin/Skin/<skin>/ plus, for libgdiplus, links named
    // literally "Skin\<skin>\<file>" in bin/.
    static string MakeSkin(params string[] skip)
    {
        string skin = "test" + Guid.NewGuid().ToString("N");
        Directory.CreateDirectory(Path.Combine(Bin, "Skin", skin));
        for (int i = 0; i < Files.Length; i++)
        {
            // skip lets a test leave a file out to exercise the missing-file path.
            if (skip.Contains(Files[i])) continue;
            using (var b = new Bitmap(27, 27))
            {
                using (var g = Graphics.FromImage(b)) g.Clear(Colors[i]);
                b.Save(Path.Combine(Bin, "Skin", skin, Files[i] + ".png"), ImageFormat.Png);
            }
        }
        // For each PNG, creates in bin a link whose name is its relative path with every slash
        // replaced by a backslash.
        Sh($"for f in Skin/{skin}/*.png; do ln -sf \"$f\" \"$(echo \"$f\" | tr / '\\\\')\"; done");
        return skin;
    }

    static void RemoveSkin(string skin) =>
        Sh($"for f in Skin/{skin}/*.png; do rm -f \"$(echo \"$f\" | tr / '\\\\')\"; done; rm -rf Skin/{skin}; rmdir Skin 2>/dev/null; true");

    /// <summary>
    /// The script is run from a temp file by sh with Bin as its working directory, so relative Skin
    /// paths resolve there. The call waits for the script to finish before deleting the file.
    /// </summary>
    static void Sh(string script)
    {
        string file = Path.GetTempFileName();
        File.WriteAllText(file, script);
        using (var p = Process.Start(new ProcessStartInfo("sh", file) { WorkingDirectory = Bin, UseShellExecute = false }))
            p.WaitForExit();
        File.Delete(file);
    }

    [Fact]
    public void StatusItemListKeepsTheGivenOrder()
    {
        // "9,0,8,1" gives EndButton, Logo, Preference, ZhEn, so the numbers map to items in
        // exactly the given order.
        Assert.Equal(new List<SI> { SI.EndButton, SI.Logo, SI.Preference, SI.ZhEn }, IconProvider.GetStatusItemList("9,0,8,1"));
    }

    [Theory]
    [InlineData("0,1,x")]
    [InlineData("0,11")]
    [InlineData("2,-1")]
    [InlineData("0, 99,1")]
    [InlineData("0,10")]
    public void AnyBadEntryGivesTheDefaultOrder(string order)
    {
        // Non-numbers, negatives and values of 10 or more make the whole list fall back to items 0
        // through 9. " 0" is accepted in the next test, so " 99" fails on its value, not its
        // space.
        Assert.Equal(Enumerable.Range(0, 10).Select(i => (SI)i), IconProvider.GetStatusItemList(order));
    }

    [Fact]
    public void EmptyEntriesAreSkipped()
    {
        // Empty entries are dropped rather than defaulted, so a string of only commas yields an
        // empty list.
        Assert.Equal(new List<SI> { SI.ZhEn, SI.EngFuHa, SI.Logo }, IconProvider.GetStatusItemList("1,,2, 0,"));
        Assert.Empty(IconProvider.GetStatusItemList(",,"));
    }

    [Fact]
    public void StatusItemByIndexIsUndefinedForWhatIsNotDefined()
    {
        Assert.Equal(SI.Preference, IconProvider.GetStatusItemByIndex("8"));
        Assert.Equal(SI.EndButton, IconProvider.GetStatusItemByIndex(9u));
        // Values of 10 or more, negative text and non-numeric text all map to Undefined.
        Assert.Equal(SI.Undefined, IconProvider.GetStatusItemByIndex(10u));
        Assert.Equal(SI.Undefined, IconProvider.GetStatusItemByIndex("-1"));
        Assert.Equal(SI.Undefined, IconProvider.GetStatusItemByIndex("a"));
    }

    [Fact]
    public void StatusBarDrawsPreferenceAfterTheOthersAndTheEndButtonLast()
    {
        string skin = MakeSkin();
        try
        {
            // "9,8,0,3" is drawn as Logo, Trad, Preference, EndButton: other items first in the
            // given order, then Preference, then EndButton. The slot starts are x = 4, 31, 58 and
            // 85, so the sampled x of 10, 35, 62 and 105 land in slots 0 to 3.
            Bitmap bar = IconProvider.GetIMEStatusBarImage(IconProvider.GetStatusItemList("9,8,0,3"), skin);
            Assert.Equal(new Size(378, 40), bar.Size);
            // x = 3 + slot * 27 + 1, from slot 0.
            Assert.Equal(0, bar.GetPixel(2, 15).A);
            Assert.Equal(Color.Red.ToArgb(), bar.GetPixel(10, 15).ToArgb());
            Assert.Equal(Color.Yellow.ToArgb(), bar.GetPixel(35, 15).ToArgb());
            Assert.Equal(Color.Orange.ToArgb(), bar.GetPixel(62, 15).ToArgb());
            Assert.Equal(Color.Black.ToArgb(), bar.GetPixel(105, 15).ToArgb());
            Assert.Equal(0, bar.GetPixel(107, 15).A);
            Assert.Equal(0, bar.GetPixel(35, 31).A);
        }
        finally { RemoveSkin(skin); }
    }

    [Fact]
    public void StatusBarIsBlankForNoSkinOrAMissingFile()
    {
        // NewCH is left out, and ZhEn, item 1, needs it.
        string skin = MakeSkin("NewCH");
        try
        {
            // A null or empty skin, a skin missing a needed file and an unknown skin all give a
            // 378 x 40 bar. Pixel 10 lies in the Logo slot, so the whole bar stays blank, not just
            // the missing icon's slot.
            foreach (string s in new[] { null, "", skin, "testNoSuchSkin" })
            {
                Bitmap bar = IconProvider.GetIMEStatusBarImage(IconProvider.GetStatusItemList("0,1,8"), s);
                Assert.Equal(new Size(378, 40), bar.Size);
                Assert.Equal(0, bar.GetPixel(10, 15).A);
            }
            // Without the unused ZhEn it draws.
            Assert.Equal(Color.Red.ToArgb(), IconProvider.GetIMEStatusBarImage(IconProvider.GetStatusItemList("0,8"), skin).GetPixel(10, 15).ToArgb());
        }
        finally { RemoveSkin(skin); }
    }

    [Fact]
    public void StatusBarIconComesFromTheSkinFolderAndIsCached()
    {
        string skin = MakeSkin();
        try
        {
            // The icon is read from Skin/<skin> under the given folder, so NewCH shows as Green,
            // the colour painted at index 1.
            Bitmap icon = IconProvider.GetStatusBarIcon(skin, Bin, Info.NewCH);
            Assert.Equal(Color.Green.ToArgb(), icon.GetPixel(5, 5).ToArgb());
            // The second call must return the same Bitmap object, not a newly loaded one.
            Assert.Same(icon, IconProvider.GetStatusBarIcon(skin, Bin, Info.NewCH));
        }
        finally { RemoveSkin(skin); }
    }

    [Fact]
    public void MissingSkinIconFallsBackToNotFoundImgAndStaysCached()
    {
        string dir = Path.Combine(Path.GetTempPath(), "test" + Guid.NewGuid().ToString("N"));
        // A folder that doesn't exist gives a transparent 27x27 image, and that fallback is cached
        // too.
        Bitmap icon = IconProvider.GetStatusBarIcon("testSkin", dir, Info.NewEn);
        Assert.Equal(new Size(27, 27), icon.Size);
        Assert.Equal(0, icon.GetPixel(5, 5).A);
        Assert.Same(icon, IconProvider.GetStatusBarIcon("testSkin", dir, Info.NewEn));
    }

    [Fact]
    public void EmbeddedImagesLoad()
    {
        // The embedded images have fixed sizes, and getRegisterImage returns 60 x 20 with or
        // without its flag.
        Assert.Equal(new Size(120, 30), IconProvider.GetCopyRightImage.Size);
        Assert.Equal(new Size(60, 20), IconProvider.getRegisterImage().Size);
        Assert.Equal(new Size(60, 20), IconProvider.getRegisterImage(true).Size);
        Assert.Equal(new Size(40, 20), IconProvider.GetDefaultCaretBg.Size);
    }
}
