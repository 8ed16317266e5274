/*
 * Exercises the exported Module1 entry points the way a native caller would: it passes pinned
 * strings and raw pointers, then checks the managed forms, controllers and UiLayer state that
 * those calls leave behind. The tests share singletons reached through UIWrapperBase<T>.Instance()
 * and UiLayer.Instance, so each test hides or resets what it showed. The thread test finishes by
 * calling InitManagedUI again, so the UI belongs to the test thread afterwards. The file-system
 * test creates a temporary skin and removes it in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Threading;
using b;
using CSharpShareCode;
using GOForms;
using std;
using Xunit;

// Drives GoingUIWrapper through Module1's entry points, as the native engine calls them. One class,
// so the tests run one after another over the UI layer's shared windows and state.
public unsafe class Module1Tests
{
    /// <summary>
    /// A null pointer is passed as the services argument of every engine callback, so these tests
    /// show the callbacks work without a services object.
    /// </summary>
    static readonly GoingUIServices* Services = null;

    /// <summary>
    /// Instance() is looked up on each access rather than cached, so after RenewManagedUI this
    /// returns the new form.
    /// </summary>
    static IMECompRichForm Comp => UIWrapperBase<IMECompRichForm>.Instance();

    [Fact]
    public void CompositionWindowShowsTextBoundariesCaretAndHighlight()
    {
        Module1.InitCompWindow();
        // The strings are pinned only for this block, so each char* is valid only during the calls
        // made inside it.
        fixed (char* font = "DejaVu Sans", words = "going input")
        {
            Module1.SetCompFont(20, font);
            // The space-separated text becomes the form's word list, which is checked as
            // {"going","input"} below.
            Module1.SetCompWordBoundary(words);
        }
        Module1.SetCompLocation(30, 40);
        Module1.SetCompCaretX(5);
        Module1.SetCompHighlight(5, 5);
        Module1.ShowCompWindow();
        Module1.BringCompWindowToFront();

        Assert.True(Module1.IsCompWindowVisible());
        Assert.Equal(new[] { "going", "input" }, Comp.Words);
        Assert.Equal((5, 5), (Comp.HighlightStart, Comp.HighlightLength));
        Assert.Equal((30, 40), (Module1.GetCompPosX(), Module1.GetCompPosY()));
        Assert.Equal(Comp.Font.Height, Module1.GetCompHeight());
        // The assertion only needs the window to be taller than one line of text, so it does not
        // depend on exact layout.
        Assert.True(Module1.GetCompWindowHeight() > Module1.GetCompHeight());
        int caretX = Module1.GetCompCaretPosX();
        // The caret sits after "going", index 5 of 11 characters, so it should fall roughly in the
        // middle of the window, offset by x = 30; for a 200-pixel-wide form the accepted range is
        // 80..180.
        Assert.InRange(caretX, 30 + Comp.Width / 4, 30 + Comp.Width * 3 / 4);

        // Clearing empties the word list and resets the caret index, but the window stays visible
        // until HideCompWindow.
        Module1.ClearComp();
        Assert.Empty(Comp.Words);
        Assert.Equal(0, Comp.CaretIndex);
        Module1.HideCompWindow();
        Assert.False(Module1.IsCompWindowVisible());
    }

    [Fact]
    public void HiddenWindowsAreNotBroughtToFront()
    {
        // Bringing a hidden window to the front must not make it visible; the status window is
        // then shown to confirm the same call works on a visible window.
        Module1.HideCompWindow();
        Module1.BringCompWindowToFront();
        Assert.False(Module1.IsCompWindowVisible());
        Module1.HideStatusWindow();
        Module1.BringStatusWindowToFront();
        Assert.False(Module1.IsStatusWindowVisible());
        Module1.ShowStatusWindow();
        Module1.BringStatusWindowToFront();
        Assert.True(Module1.IsStatusWindowVisible());
        Module1.HideStatusWindow();
    }

    [Fact]
    public void CandidatesAreShownAndTheSelectionIsReadBack()
    {
        // Spaces separate cells and the newline starts a new row, which gives two rows:
        // {"1.in","2.ink"} and {"3.input"}.
        fixed (char* candidates = "1.in 2.ink\n3.input")
        {
            Module1.SetCandidates(candidates);
        }
        IMECandidateFormController controller = UIWrapperBase<IMECandidateFormController>.Instance();
        Assert.True(controller.Form.Visible);
        Assert.Equal(new[] { new[] { "1.in", "2.ink" }, new[] { "3.input" } }, controller.Grid.Rows);
        Assert.Equal(0, Module1.GetSelectedIndexOf1DCandidate(Services));

        // Point(0, 1) is column 0 of row 1. Row 0 holds two cells, so the flattened index read
        // back below is 0 + 2 = 2.
        controller.Grid.SelectCell(new Point(0, 1));
        ac selected;
        // The call returns the same pointer it was given, and the two ints it writes there are
        // read back as (column, row).
        Assert.True(&selected == Module1.GetSelectedIndexOf2DCandidate(Services, &selected));
        Assert.Equal((0, 1), (*(int*)&selected, *((int*)&selected + 1)));
        Assert.Equal(2, Module1.GetSelectedIndexOf1DCandidate(Services));

        // A null or empty list leaves the candidates shown as they are.
        fixed (char* empty = "")
        {
            Module1.SetCandidates(empty);
        }
        Module1.SetCandidates(null);
        // Two rows remain after the empty and null calls, so neither call cleared the grid.
        Assert.Equal(2, controller.Grid.Rows.Length);
        controller.Form.Hide();
    }

    [Fact]
    public void NotifyWindowShowsTheNotice()
    {
        // The notify window is initialised before the first SetNotifyString; an empty string hides
        // it again.
        Module1.InitNotifyWindow();
        IMENotifyController notify = UIWrapperBase<IMENotifyController>.Instance();
        fixed (char* text = "Switched to English", empty = "")
        {
            Module1.SetNotifyString(text);
            Assert.Equal("Switched to English", notify.Label.Text);
            Assert.True(notify.Form.Visible);
            Module1.SetNotifyString(empty);
            Assert.False(notify.Form.Visible);
        }
    }

    [Fact]
    public void StatusWindowShowsTheBarOfTheConfigsSkin()
    {
        // A skin in the install folder with only the preference icon, and an order naming only it.
        string bin = Go9.GetGoing9InstallDir(), skin = "test" + Guid.NewGuid().ToString("N");
        // The icon is 27 by 27 pixels and solid red, so any pixel inside its drawn area reads back
        // as red.
        string file = Path.Combine(bin, "Skin", skin, "NewOption.png");
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        using (Bitmap icon = new Bitmap(27, 27))
        {
            using (Graphics g = Graphics.FromImage(icon)) g.Clear(Color.Red);
            icon.Save(file, ImageFormat.Png);
        }
        // libgdiplus opens the path with its backslashes as a file name: a link by that name.
        string link = Path.Combine(bin, "Skin\\" + skin + "\\NewOption.png");
        // Quotes keep paths with spaces as single arguments, and WaitForExit makes sure the link
        // exists before the skin is loaded.
        Process.Start("ln", "-s \"" + file + "\" \"" + link + "\"").WaitForExit();
        try
        {
            Module1.SetStatusWindowInitialized(true);
            Assert.True(Module1.IsStatusWindowInitialized());
            Module1.SetStatusWindowLocation(50, 60);
            int services;
            // Only the address of this local int is compared later; the test never dereferences
            // it.
            Module1.SetServerServices((IGoingServerServices*)&services);
            fixed (char* s = skin, o = "8")
            {
                z configs = new z { skin = s, statusOrder = o };
                Module1.OnKernelReloaded(Services, &configs);
            }
            Module1.ShowStatusWindowIfHidden();
            IMEStatusForm status = UIWrapperBase<IMEStatusForm>.Instance();
            Assert.True(Module1.IsStatusWindowVisible());
            Assert.Equal(new Point(50, 60), status.Location);
            Assert.True(status.ImeClient.ServerServices == (IGoingServerServices*)&services);
            // Pixel (17, 16) is 13 pixels into the icon after offsets of 3 + 1 horizontally and 3
            // vertically, which is its centre, so a red value shows that the skin's icon was
            // drawn.
            Assert.Equal(Color.Red.ToArgb(), ((Bitmap)status.BackgroundImage).GetPixel(3 + 1 + 13, 3 + 13).ToArgb());
            Module1.HideStatusWindow();
            Assert.False(Module1.IsStatusWindowVisible());
        }
        finally
        {
            // Removal runs in finally so the link and skin go away even when an assertion fails;
            // the Skin folder itself is deleted only when nothing else is left in it.
            Process.Start("rm", "\"" + link + "\"").WaitForExit();
            Directory.Delete(Path.Combine(bin, "Skin", skin), true);
            if (Directory.GetFileSystemEntries(Path.Combine(bin, "Skin")).Length == 0) Directory.Delete(Path.Combine(bin, "Skin"));
        }
    }

    [Fact]
    public void EngineStateReachesTheSubscribers()
    {
        UiLayer ui = UiLayer.Instance;
        List<string> got = new List<string>();
        ui.ZhEnStateChanged += v => got.Add("ZhEn " + v);
        ui.EngFuHaStateChanged += v => got.Add("EngFuHa " + v);
        ui.ActiveModuleChanged += v => got.Add("Module " + v);
        // The handler reads StatusOrder at the moment the event fires, so "Reloaded 0,1" shows
        // that the storage is updated before KernelReloaded is raised.
        ui.KernelReloaded += () => got.Add("Reloaded " + GoingUIServices.GoingKernelRootStorage.StatusOrder);
        ui.KernelInitialized += () => got.Add("Initialized");
        ui.WordComplete += (text, pcode) => got.Add("Word " + text + " " + pcode);
        ui.OutputFilterChanged += v => got.Add("Filter " + (int)v);
        ui.TTSOnOffChanged += v => got.Add("TTS " + v);
        ui.ReplaceReturnToF9Changed += v => got.Add("F9 " + v);
        ui.UIManager.Activated += () => got.Add("Activated");

        Module1.OnZhEnStateChanged(Services, true);
        Module1.OnEngFuHaStateChanged(Services, true);
        Module1.OnActiveModuleChanged(Services, 7);
        fixed (char* s = "", o = "0,1")
        {
            z configs = new z { skin = s, statusOrder = o };
            Module1.OnKernelReloaded(Services, &configs);
        }
        Module1.OnKernelInitialized(Services);
        fixed (char* text = "input", pcode = "inp")
        {
            Module1.OnWordComplete(Services, text, pcode);
        }
        Module1.OnOutputFilterChanged(Services, (G9OutputFilterId)3);
        Module1.OnTTSOnOffChanged(Services, true);
        Module1.OnReplaceReturnToF9Changed(Services, false);
        Module1.ActivateUIManager(Services);
        // The expected list follows the order of the calls, so every event must be raised
        // synchronously, before its entry point returns.
        Assert.Equal(new[] { "ZhEn True", "EngFuHa True", "Module 7", "Reloaded 0,1", "Initialized", "Word input inp", "Filter 3", "TTS True", "F9 False", "Activated" }, got);

        Module1.SetImeWnd(Services, (HWND__*)0x1234);
        Assert.Equal((IntPtr)0x1234, ui.ImeWnd);
        ui.SuggestOutputFilterID = (G9OutputFilterId)4;
        Assert.Equal(4, (int)Module1.GetSuggestOutputFilterId(Services));
        fixed (char* user = "u", build = "b", sn = "s", disk = "d", expired = "e", modify = "m")
        {
            Module1.SetRegistration(Services, user, build, sn, disk, expired, modify);
        }
        Assert.Equal("u b s d e m", string.Join(" ", ui.UserName, ui.BuildDate, ui.ProductSN, ui.DiskSerialNumber, ui.ExpiredDate, ui.IsModifyDate));
    }

    /// <summary>
    /// Runs f on a new thread and joins it; Join ensures the result written on that thread is seen
    /// here.
    /// </summary>
    static bool OnOtherThread(Func<bool> f)
    {
        bool result = false;
        Thread thread = new Thread(() => result = f());
        thread.Start();
        thread.Join();
        return result;
    }

    [Fact]
    public void ManagedUIIsRenewedForAnotherThread()
    {
        Module1.InitManagedUI();
        Assert.False(Module1.NeedToRenewUI());
        // NeedToRenewUI is false on the thread that built the UI and true on any other thread.
        Assert.True(OnOtherThread(Module1.NeedToRenewUI));

        IMECompRichForm old = Comp;
        // Renewing on the other thread moves ownership there, so the test thread now reports that
        // it needs a renewal, and the old form is disposed and replaced.
        Assert.False(OnOtherThread(() => { Module1.RenewManagedUI(); return Module1.NeedToRenewUI(); }));
        Assert.True(Module1.NeedToRenewUI());
        Assert.True(old.IsDisposed);
        Assert.NotSame(old, Comp);
        // Re-initialising hands the UI back to the test thread for the tests that follow.
        Module1.InitManagedUI();
    }

    [Fact]
    public void HandleCarriesTheLoadFailureMessage()
    {
        // The struct lives on the stack; after destruction its first eight bytes are expected to
        // be zero.
        LanguageSupport* support = stackalloc LanguageSupport[1];
        Module1.ConstructLanguageSupport(support);
        Assert.Null(Module1.GetHandleTarget((be*)support));
        // The stage's message is stored before the native step runs, which cannot run here.
        Assert.ThrowsAny<Exception>(() => Module1.InitializeDefaultDomain(support));
        Assert.Equal("The C++ module failed to load while attempting to initialize the default appdomain.\n", Module1.GetHandleTarget((be*)support));
        Module1.DestroyLanguageSupport(support);
        Assert.Equal(0L, *(long*)support);
    }

    [Fact]
    public void ModuleBookkeepingRunsOnlyOnce()
    {
        Assert.True(Module1.IsSafeToRunManagedCode());
        // Any other reason value makes managed code unsafe to run; uint.MaxValue is restored
        // because under it the earlier check returned true.
        Module1.__native_dllmain_reason = 1;
        Assert.False(Module1.IsSafeToRunManagedCode());
        Module1.__native_dllmain_reason = uint.MaxValue;

        // Not registered: nothing happens. Registered: only the first unload counts down and calls
        // the (native) exit callbacks.
        Module1.hk = 2;
        Module1.DomainUnload(null, EventArgs.Empty);
        Assert.Equal((0, 2), (Module1.s_uninitialized, Module1.hk));
        Module1.s_registeredForUnload = 1;
        // The first registered unload throws while calling the exit callbacks, but the counters
        // have already changed by then, and the second call leaves them as (1, 1).
        Assert.ThrowsAny<Exception>(() => Module1.DomainUnload(null, EventArgs.Empty));
        Module1.DomainUnload(null, EventArgs.Empty);
        Assert.Equal((1, 1), (Module1.s_uninitialized, Module1.hk));
        Module1.ResetRegisteredForUnload();
        Module1.ResetUninitialized();

        // The at-exit lock is released (natively) only when the last reference goes.
        Module1.s_atExitLockRefCount = 2;
        // Going from 2 to 1 releases nothing; the second call reaches zero, and its native release
        // throws after the count has dropped.
        Module1.ReleaseAtExitLockRef();
        Assert.Equal(1, Module1.s_atExitLockRefCount);
        Assert.ThrowsAny<Exception>(() => Module1.ReleaseAtExitLockRef());
        Assert.Equal(0, Module1.s_atExitLockRefCount);
    }

    [Fact]
    public void IniFileControllerKeepsAndTracesItsPath()
    {
        StringWriter trace = new StringWriter();
        TextWriterTraceListener listener = new TextWriterTraceListener(trace);
        Trace.Listeners.Add(listener);
        try
        {
            Assert.Equal("test.ini", new IniFileController("test.ini").path);
            // The listener is flushed before the StringWriter is read, and it is removed in
            // finally so later trace output does not reach it.
            listener.Flush();
            Assert.Contains("IniFileController [IniFileController] : File Path : test.ini", trace.ToString());
        }
        finally { Trace.Listeners.Remove(listener); }
    }
}
