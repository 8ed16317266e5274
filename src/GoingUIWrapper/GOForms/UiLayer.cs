using System;
using System.Drawing;

namespace GOForms
{
    /// <summary>The engine's output filter id, passed through as the engine gives it.</summary>
    internal enum G9OutputFilterId { }

    /// <summary>
    /// The engine's state as the managed UI sees it: each Fire…Event method raises its event with the
    /// value the engine gave, and the properties hold what the engine sets or reads back.
    /// </summary>
    internal class UiLayer
    {
        public static readonly UiLayer Instance = new UiLayer();

        public event Action<bool> ZhEnStateChanged;
        public event Action<bool> EngFuHaStateChanged;
        public event Action<int> ActiveModuleChanged;
        public event Action KernelReloaded;
        public event Action KernelInitialized;
        public event Action<string, string> WordComplete;
        public event Action<G9OutputFilterId> OutputFilterChanged;
        public event Action<bool> TTSOnOffChanged;
        public event Action<bool> ReplaceReturnToF9Changed;

        public readonly UIManager UIManager = new UIManager();

        public IntPtr ImeWnd { get; set; }

        /// <summary>Set by the candidate window when a candidate is selected.</summary>
        public int SelectedIndexOf1DCandidate { get; set; }

        /// <summary>X is the column, Y the row of the selected candidate.</summary>
        public Point SelectedIndexOf2DCandidate { get; set; }

        public G9OutputFilterId SuggestOutputFilterID { get; set; }

        /// <summary>The registration values, kept as the engine gives them.</summary>
        public string UserName { get; private set; }
        public string BuildDate { get; private set; }
        public string ProductSN { get; private set; }
        public string DiskSerialNumber { get; private set; }
        public string ExpiredDate { get; private set; }
        public string IsModifyDate { get; private set; }

        public void FireZhEnStateChangedEvent(bool isChinese) => ZhEnStateChanged?.Invoke(isChinese);

        public void FireEngFuHaStateChangedEvent(bool isEngFullMode) => EngFuHaStateChanged?.Invoke(isEngFullMode);

        public void FireActiveModuleChangedEvent(int activeModuleId) => ActiveModuleChanged?.Invoke(activeModuleId);

        public void FireKernelReloadedEvent() => KernelReloaded?.Invoke();

        public void FireKernelInitializedEvent() => KernelInitialized?.Invoke();

        public void FireWordCompleteEvent(string text, string pcode) => WordComplete?.Invoke(text, pcode);

        public void FireOutputFilterChangedEvent(G9OutputFilterId activeOutputFilterId) => OutputFilterChanged?.Invoke(activeOutputFilterId);

        public void FireTTSOnOffChangedEvent(bool isTTSOn) => TTSOnOffChanged?.Invoke(isTTSOn);

        public void FireReplaceReturnToF9ChangedEvent(bool isReplaceReturnToF9) => ReplaceReturnToF9Changed?.Invoke(isReplaceReturnToF9);

        public void SetRegistration(string userName, string buildDate, string productSN, string diskSerialNumber, string expiredDate, string isModifyDate)
        {
            UserName = userName;
            BuildDate = buildDate;
            ProductSN = productSN;
            DiskSerialNumber = diskSerialNumber;
            ExpiredDate = expiredDate;
            IsModifyDate = isModifyDate;
        }
    }

    /// <summary>Raises Activated when the engine activates the UI.</summary>
    internal class UIManager
    {
        public event Action Activated;

        public void Activate() => Activated?.Invoke();
    }
}
