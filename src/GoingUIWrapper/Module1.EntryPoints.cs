/*
 * Static entry points that native code calls to reach the managed UI. Most of them forward to a
 * process-wide singleton: UiLayer.Instance for input-mode, configuration and candidate-selection
 * state, or UIWrapperBase<T>.Instance() for the candidate, composition, notify and status windows.
 * Booleans cross the boundary as single bytes through the U1 marshalling on parameters and
 * returns.
 */
using System.Drawing;
using System.Runtime.InteropServices;
using System.Security;
using GOForms;

internal partial class Module1
{
    /// <summary>
    /// Suppressing the unmanaged-code security check removes the per-call stack walk for this
    /// P/Invoke.
    /// </summary>
    [DllImport("kernel32.dll")]
    [SuppressUnmanagedCodeSecurity]
    public static extern uint GetCurrentThreadId();

    internal static unsafe void OnEngFuHaStateChanged(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isEngFullMode)
    {
        UiLayer.Instance.FireEngFuHaStateChangedEvent(isEngFullMode);
    }

    internal static unsafe void SetConfigs(GoingUIServices* t, std.z* configs)
    {
        GoingUIServices.GoingKernelRootStorage.SetConfigs(configs);
    }

    internal static unsafe void SetImeWnd(GoingUIServices* t, HWND__* imeWnd)
    {
        UiLayer.Instance.ImeWnd = new System.IntPtr(imeWnd);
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

    internal static unsafe G9OutputFilterId GetSuggestOutputFilterId(GoingUIServices* t)
    {
        return UiLayer.Instance.SuggestOutputFilterID;
    }

    internal static unsafe void OnTTSOnOffChanged(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isTTSOn)
    {
        UiLayer.Instance.FireTTSOnOffChangedEvent(isTTSOn);
    }

    internal static unsafe void ActivateUIManager(GoingUIServices* t)
    {
        UiLayer.Instance.UIManager.Activate();
    }

    internal static unsafe void SetCandidates(char* candidates)
    {
        if (candidates != null)
        {
            // Walks to the terminating zero char to measure the string. A null pointer or an empty
            // string (end equals candidates, so the difference is 0) leaves the candidate form
            // untouched, while "ab" gives a length of 2 and is forwarded.
            char* end = candidates;
            if (*end != 0)
            {
                do
                {
                    end++;
                } while (*end != 0);
            }
            if (end - candidates != 0)
            {
                // new string(char*) copies the characters up to the same zero terminator.
                UIWrapperBase<IMECandidateFormController>.Instance().SetCandidates(new string(candidates));
            }
        }
    }

    internal static void InitCompWindow()
    {
        // Calling Instance() creates the composition window on first use; the returned object is
        // discarded.
        UIWrapperBase<IMECompRichForm>.Instance();
    }

    internal static void InitNotifyWindow()
    {
        UIWrapperBase<IMENotifyController>.Instance();
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static bool IsStatusWindowInitialized()
    {
        return UIWrapperBase<IMEStatusForm>.IsInitialized();
    }

    internal static void SetStatusWindowInitialized([MarshalAs(UnmanagedType.U1)] bool isInitialized)
    {
        UIWrapperBase<IMEStatusForm>.SetIsInitialized(isInitialized);
    }

    internal static void SetStatusWindowLocation(int x, int y)
    {
        UIWrapperBase<IMEStatusForm>.Instance().RequestSetLocation(x, y);
    }

    internal static void ShowStatusWindowIfHidden()
    {
        // Show is skipped when the window is already visible, unlike ShowStatusWindow below, which
        // calls Show unconditionally.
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
        // Only a visible status window is raised, so a hidden one stays hidden.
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

    internal static unsafe void SetServerServices(IGoingServerServices* serverServices)
    {
        // Wraps the native server-services pointer and hands the wrapper to the status form.
        UIWrapperBase<IMEStatusForm>.Instance().SetGOImeClientClrWrapper(new GOImeClientClrWrapperImpl(serverServices));
    }
}
