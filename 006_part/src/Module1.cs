using System.Drawing;
using System.Runtime.InteropServices;
using System.Security;
using GOForms;

/// <summary>
/// Entry points called from the native engine; each forwards to the managed interface layer or to
/// one of the window singletons, and the GoingUIServices pointer passed first is never read here.
/// </summary>
internal class Module1
{
    [DllImport("kernel32.dll")]
    [SuppressUnmanagedCodeSecurity]
    public static extern uint GetCurrentThreadId();

    internal static unsafe void OnZhEnStateChanged(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isChinese)
    {
        UiLayer.Instance.FireZhEnStateChangedEvent(isChinese);
    }

    internal static unsafe void OnEngFuHaStateChanged(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isEngFullMode)
    {
        UiLayer.Instance.FireEngFuHaStateChangedEvent(isEngFullMode);
    }

    internal static unsafe void OnActiveModuleChanged(GoingUIServices* t, int activeModuleId)
    {
        UiLayer.Instance.FireActiveModuleChangedEvent(activeModuleId);
    }

    internal static unsafe void OnKernelReloaded(GoingUIServices* t, std.z* configs)
    {
        // Configs are stored before the reload event fires so that handlers read the new settings.
        GoingUIServices.GoingKernelRootStorage.SetConfigs(configs);
        UiLayer.Instance.FireKernelReloadedEvent();
    }

    internal static unsafe void SetConfigs(GoingUIServices* t, std.z* configs)
    {
        GoingUIServices.GoingKernelRootStorage.SetConfigs(configs);
    }

    internal static unsafe void SetImeWnd(GoingUIServices* t, HWND__* imeWnd)
    {
        System.IntPtr imeWndPtr = new System.IntPtr(imeWnd);
        UiLayer.Instance.ImeWnd = imeWndPtr;
    }

    internal static unsafe void OnKernelInitialized(GoingUIServices* t)
    {
        UiLayer.Instance.FireKernelInitializedEvent();
    }

    internal static unsafe int GetSelectedIndexOf1DCandidate(GoingUIServices* t)
    {
        return UiLayer.Instance.SelectedIndexOf1DCandidate;
    }

    internal static unsafe std.ac* GetSelectedIndexOf2DCandidate(GoingUIServices* t, std.ac* x)
    {
        Point point = UiLayer.Instance.SelectedIndexOf2DCandidate;
        *(int*)x = point.X;
        *(int*)((byte*)x + 4) = point.Y;
        return x;
    }

    internal static unsafe void OnWordComplete(GoingUIServices* t, char* text, char* pcode)
    {
        // new string on a char pointer reads up to the first zero, so both text and pcode must be
        // zero-terminated.
        UiLayer.Instance.FireWordCompleteEvent(new string(text), new string(pcode));
    }

    internal static unsafe void OnOutputFilterChanged(GoingUIServices* t, G9OutputFilterId activeOutputFilterId)
    {
        UiLayer.Instance.FireOutputFilterChangedEvent(activeOutputFilterId);
    }

    internal static unsafe G9OutputFilterId GetSuggestOutputFilterId(GoingUIServices* t)
    {
        return UiLayer.Instance.SuggestOutputFilterID;
    }

    internal static unsafe void OnReplaceReturnToF9Changed(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isReplaceReturnToF9)
    {
        // This toggle raises the same event as the speech on/off change, so listeners receive it
        // as a speech state.
        UiLayer.Instance.FireTTSOnOffChangedEvent(isReplaceReturnToF9);
    }

    internal static unsafe void OnTTSOnOffChanged(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isTTSOn)
    {
        UiLayer.Instance.FireTTSOnOffChangedEvent(isTTSOn);
    }

    internal static unsafe void SetRegistration(GoingUIServices* t, char* userName, char* buildDate, char* productSN, char* diskSerialNumber, char* expiredDate, char* isModifyDate)
    {
        // Each pointer becomes a managed string before the call, so the native buffers need only
        // live for the duration of this call.
        UiLayer.Instance.SetRegistration(new string(userName), new string(buildDate), new string(productSN), new string(diskSerialNumber), new string(expiredDate), new string(isModifyDate));
    }

    internal static unsafe void ActivateUIManager(GoingUIServices* t)
    {
        UiLayer.Instance.UIManager.Activate();
    }

    internal static unsafe void SetCandidates(char* t)
    {
        if (t != null)
        {
            // Scans to the terminating zero only to learn whether the string is empty; candidates
            // are pushed only when at least one character precedes it, so a null or empty list
            // leaves the current candidates unchanged.
            char* v1 = t;
            if (*v1 != 0)
            {
                do
                {
                    v1++;
                } while (*v1 != 0);
            }
            if (v1 - t != 0)
            {
                UIWrapperBase<IMECandidateFormController>.Instance().SetCandidates(new string(t));
            }
        }
    }

    internal static void SetCompCaretX(int t)
    {
        UIWrapperBase<IMECompRichForm>.Instance().SetCaretX(t);
    }

    internal static void SetCompHighlight(int t, int x)
    {
        UIWrapperBase<IMECompRichForm>.Instance().SetHighlight(t, x);
    }

    internal static void ShowCompWindow()
    {
        UIWrapperBase<IMECompRichForm>.Instance().Show();
    }

    internal static void SetCompLocation(int x, int y)
    {
        UIWrapperBase<IMECompRichForm>.Instance().RequestSetLocation(x, y);
    }

    internal static unsafe void SetCompFont(int fontHeight, char* fontName)
    {
        UIWrapperBase<IMECompRichForm>.Instance().SetFont(fontHeight, new string(fontName));
    }

    internal static void HideCompWindow()
    {
        UIWrapperBase<IMECompRichForm>.Instance().Hide();
    }

    internal static void ClearComp()
    {
        UIWrapperBase<IMECompRichForm>.Instance().ClearComp();
    }

    internal static int GetCompWindowHeight()
    {
        return UIWrapperBase<IMECompRichForm>.Instance().Height;
    }

    internal static int GetCompCaretPosX()
    {
        return UIWrapperBase<IMECompRichForm>.Instance().GetCaretPosX();
    }

    internal static void InitCompWindow()
    {
        // Called only for its side effect: getting the instance creates the composition window if
        // it does not exist yet.
        UIWrapperBase<IMECompRichForm>.Instance();
    }

    internal static int GetCompPosX()
    {
        return UIWrapperBase<IMECompRichForm>.Instance().GetCompPosX();
    }

    internal static int GetCompPosY()
    {
        return UIWrapperBase<IMECompRichForm>.Instance().GetCompPosY();
    }

    internal static int GetCompHeight()
    {
        return UIWrapperBase<IMECompRichForm>.Instance().GetCompHeight();
    }

    internal static unsafe void SetCompWordBoundary(char* lpStr)
    {
        UIWrapperBase<IMECompRichForm>.Instance().SetWordBoundary(new string(lpStr));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsCompWindowVisible()
    {
        return UIWrapperBase<IMECompRichForm>.Instance().Visible;
    }

    internal static void BringCompWindowToFront()
    {
        // The front call is made only while the window is visible, so a hidden window is never
        // raised.
        if (UIWrapperBase<IMECompRichForm>.Instance().Visible)
        {
            UIWrapperBase<IMECompRichForm>.Instance().SetWindowToFront();
        }
    }

    internal static void InitManagedUI()
    {
        UIWrapperSharedData.InitManagedUI();
    }

    internal static void RenewManagedUI()
    {
        UIWrapperSharedData.RenewManagedUI();
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool NeedToRenewUI()
    {
        // True when the calling thread differs from the one recorded in g_uiNativeThreadID, so the
        // managed windows were created on another thread and must be renewed before use.
        return GetCurrentThreadId() != UIWrapperSharedData.g_uiNativeThreadID;
    }

    internal static void InitNotifyWindow()
    {
        // Same pattern as the composition window: creating the notify window ahead of the first
        // message.
        UIWrapperBase<IMENotifyController>.Instance();
    }

    internal static unsafe void SetNotifyString(char* t)
    {
        UIWrapperBase<IMENotifyController>.Instance().SetNotifyStr(new string(t));
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsStatusWindowInitialized()
    {
        return UIWrapperBase<IMEStatusForm>.IsInitialized();
    }

    internal static void SetStatusWindowInitialized([MarshalAs(UnmanagedType.U1)] bool t)
    {
        UIWrapperBase<IMEStatusForm>.SetIsInitialized(t);
    }

    internal static void SetStatusWindowLocation(int t, int x)
    {
        UIWrapperBase<IMEStatusForm>.Instance().RequestSetLocation(t, x);
    }

    internal static void ShowStatusWindowIfHidden()
    {
        // Show is skipped when the window is already visible, unlike ShowStatusWindow, which
        // always calls it.
        if (!UIWrapperBase<IMEStatusForm>.Instance().Visible)
        {
            UIWrapperBase<IMEStatusForm>.Instance().Show();
        }
    }

    internal static void ShowStatusWindow()
    {
        UIWrapperBase<IMEStatusForm>.Instance().Show();
    }

    internal static void BringStatusWindowToFront()
    {
        if (UIWrapperBase<IMEStatusForm>.Instance().Visible)
        {
            UIWrapperBase<IMEStatusForm>.Instance().SetWindowToFront();
        }
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsStatusWindowVisible()
    {
        return UIWrapperBase<IMEStatusForm>.Instance().Visible;
    }

    internal static void HideStatusWindow()
    {
        UIWrapperBase<IMEStatusForm>.Instance().Hide();
    }

    internal static unsafe void SetServerServices(IGoingServerServices* t)
    {
        // Each call wraps the server services pointer in a new wrapper and hands it to the status
        // window.
        GOImeClientClrWrapperImpl wrapper = new GOImeClientClrWrapperImpl(t);
        UIWrapperBase<IMEStatusForm>.Instance().SetGOImeClientClrWrapper(wrapper);
    }
}
