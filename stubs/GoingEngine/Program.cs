// Stand-in for the native input-method engine, which hosts GoingUIWrapper and is not rebuilt here.
// It starts the managed UI layer and calls Module1's entry points as the engine does: configs, engine
// state, composition text, candidates, notice and status bar; it prints what the UI layer's events
// deliver and what the engine reads back, then keeps the windows up for a few seconds.
// Usage: GoingEngine.exe [skin] [status order] [seconds]
using System;
using System.Threading;
using System.Windows.Forms;
using GOForms;
using std;

internal static unsafe class Program
{
    [STAThread]
    private static void Main(string[] args)
    {
        string skin = args.Length > 0 ? args[0] : "";
        string order = args.Length > 1 ? args[1] : "0,1,2,3,4,5,6,7,8,9";
        int seconds = args.Length > 2 ? int.Parse(args[2]) : 10;

        UiLayer ui = UiLayer.Instance;
        ui.ZhEnStateChanged += v => Console.WriteLine("ZhEnStateChanged: " + v);
        ui.EngFuHaStateChanged += v => Console.WriteLine("EngFuHaStateChanged: " + v);
        ui.ActiveModuleChanged += v => Console.WriteLine("ActiveModuleChanged: " + v);
        ui.KernelReloaded += () => Console.WriteLine("KernelReloaded: skin '" + GoingUIServices.GoingKernelRootStorage.Skin + "', order " + GoingUIServices.GoingKernelRootStorage.StatusOrder);
        ui.KernelInitialized += () => Console.WriteLine("KernelInitialized");
        ui.WordComplete += (text, pcode) => Console.WriteLine("WordComplete: " + text + " / " + pcode);
        ui.OutputFilterChanged += v => Console.WriteLine("OutputFilterChanged: " + (int)v);
        ui.TTSOnOffChanged += v => Console.WriteLine("TTSOnOffChanged: " + v);
        ui.ReplaceReturnToF9Changed += v => Console.WriteLine("ReplaceReturnToF9Changed: " + v);
        ui.UIManager.Activated += () => Console.WriteLine("UIManager.Activated");

        GoingUIServices* services = null;
        Module1.InitManagedUI();
        bool otherThread = false;
        Thread thread = new Thread(() => otherThread = Module1.NeedToRenewUI());
        thread.Start();
        thread.Join();
        Console.WriteLine("NeedToRenewUI: here " + Module1.NeedToRenewUI() + ", on another thread " + otherThread);

        fixed (char* s = skin, o = order)
        {
            z configs = new z { skin = s, statusOrder = o };
            Module1.SetConfigs(services, &configs);
            Module1.OnKernelReloaded(services, &configs);
        }
        Module1.OnKernelInitialized(services);
        Module1.SetImeWnd(services, (HWND__*)0x4242);
        Console.WriteLine("ImeWnd: 0x" + ui.ImeWnd.ToString("x"));
        Module1.ActivateUIManager(services);
        Module1.OnZhEnStateChanged(services, true);
        Module1.OnEngFuHaStateChanged(services, false);
        Module1.OnActiveModuleChanged(services, 3);
        Module1.OnOutputFilterChanged(services, (G9OutputFilterId)2);
        Module1.OnTTSOnOffChanged(services, true);
        Module1.OnReplaceReturnToF9Changed(services, false);
        fixed (char* text = "input", pcode = "inpt")
        {
            Module1.OnWordComplete(services, text, pcode);
        }
        fixed (char* user = "Test User", build = "2024-01-02", sn = "SN-0001", disk = "DISK-01", expired = "2099-12-31", modify = "0")
        {
            Module1.SetRegistration(services, user, build, sn, disk, expired, modify);
        }
        Console.WriteLine("Registration: " + ui.UserName + ", " + ui.BuildDate + ", " + ui.ProductSN + ", " + ui.DiskSerialNumber + ", " + ui.ExpiredDate + ", " + ui.IsModifyDate);
        Console.WriteLine("GetSuggestOutputFilterId: " + (int)Module1.GetSuggestOutputFilterId(services));

        Module1.InitCompWindow();
        fixed (char* font = "DejaVu Sans", words = "going input method")
        {
            Module1.SetCompFont(22, font);
            Module1.SetCompLocation(120, 100);
            Module1.SetCompWordBoundary(words);
        }
        Module1.SetCompHighlight(5, 5);
        Module1.SetCompCaretX(10);
        Module1.ShowCompWindow();
        Module1.BringCompWindowToFront();
        Console.WriteLine("Composition: visible " + Module1.IsCompWindowVisible() + ", at " + Module1.GetCompPosX() + "," + Module1.GetCompPosY() + ", height " + Module1.GetCompWindowHeight() + ", line " + Module1.GetCompHeight() + ", caret x " + Module1.GetCompCaretPosX());

        fixed (char* candidates = "1.in 2.ink 3.inn\n4.input 5.inside")
        {
            Module1.SetCandidates(candidates);
        }
        UIWrapperBase<IMECandidateFormController>.Instance().Grid.SelectCell(new System.Drawing.Point(1, 1));
        ac selected;
        Module1.GetSelectedIndexOf2DCandidate(services, &selected);
        Console.WriteLine("Selected candidate: " + Module1.GetSelectedIndexOf1DCandidate(services) + ", column " + *(int*)&selected + " row " + *((int*)&selected + 1));

        Module1.InitNotifyWindow();
        fixed (char* notice = "Switched to English")
        {
            Module1.SetNotifyString(notice);
        }

        int wrapper;
        Module1.SetServerServices((IGoingServerServices*)&wrapper);
        Module1.SetStatusWindowLocation(120, 300);
        Module1.ShowStatusWindowIfHidden();
        Module1.BringStatusWindowToFront();
        Module1.SetStatusWindowInitialized(true);
        Console.WriteLine("Status: initialized " + Module1.IsStatusWindowInitialized() + ", visible " + Module1.IsStatusWindowVisible());

        System.Windows.Forms.Timer timer = new System.Windows.Forms.Timer { Interval = seconds * 1000 };
        timer.Tick += (sender, e) => Application.ExitThread();
        timer.Start();
        Application.Run();
        Module1.HideStatusWindow();
        Module1.HideCompWindow();
    }
}
