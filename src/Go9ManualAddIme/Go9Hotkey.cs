using System;
using Microsoft.Win32;

namespace Go9ManualAddIme
{
    /// <summary>
    /// Finds the IME's keyboard layout and sets its hotkey, in the registry where Windows keeps
    /// them: HKLM\SYSTEM\CurrentControlSet\Control\Keyboard Layouts\&lt;KLID&gt; (value "Ime File")
    /// and HKCU\Control Panel\Input Method\Hot Keys\&lt;hotkey id&gt;.
    /// </summary>
    class Go9Hotkey
    {
        /// <summary>
        /// IME_HOTKEY_DSWITCH_FIRST..LAST: the hotkey ids that switch straight to one layout.
        /// </summary>
        private const int IME_HOTKEY_DSWITCH_FIRST = 0x100;
        private const int IME_HOTKEY_DSWITCH_LAST = 0x11F;

        /// <summary>
        /// MOD_CONTROL | MOD_SHIFT on either side (MOD_LEFT | MOD_RIGHT), and VK_0, as REG_BINARY.
        /// </summary>
        private static readonly byte[] m_ctrlShiftModifiers = { 0x06, 0xC0, 0x00, 0x00 };
        private static readonly byte[] m_virtualKey0 = { 0x30, 0x00, 0x00, 0x00 };

        /// <summary>
        /// The found layout's handle bytes, as the hotkey's "Target IME" holds them.
        /// </summary>
        private byte[] m_layoutBytes;

        /// <summary>
        /// Looks for the layout whose "Ime File" is imeFile (without regard to case). On success
        /// layout gets its KLID text (e.g. "E0200404") and layoutBytes its handle in little-endian
        /// bytes (04 04 20 E0); false when no layout names that IME.
        /// </summary>
        public bool GetAsianImeKeyboardLayout(string imeFile, ref string layout, ref byte[] layoutBytes)
        {
            using (RegistryKey layoutsKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Control\\Keyboard Layouts"))
            {
                if (layoutsKey == null)
                {
                    return false;
                }
                foreach (string klid in layoutsKey.GetSubKeyNames())
                {
                    using (RegistryKey layoutKey = layoutsKey.OpenSubKey(klid))
                    {
                        if (string.Equals(Convert.ToString(layoutKey.GetValue("Ime File")), imeFile, StringComparison.OrdinalIgnoreCase))
                        {
                            // Windows names the keys in upper case; Mono's emulation keeps them in lower case.
                            layout = klid.ToUpperInvariant();
                            layoutBytes = BitConverter.GetBytes(Convert.ToUInt32(klid, 16));
                            m_layoutBytes = layoutBytes;
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Sets Ctrl+Shift+0 on the direct-switch hotkey that already targets the layout found by
        /// GetAsianImeKeyboardLayout, else on the first one that targets no layout. False when
        /// none is free or the registry cannot be written.
        /// </summary>
        public bool SetHotkey_CtrlShift0()
        {
            try
            {
                using (RegistryKey hotKeys = Registry.CurrentUser.CreateSubKey("Control Panel\\Input Method\\Hot Keys"))
                {
                    string hotkeyId = null;
                    for (int id = IME_HOTKEY_DSWITCH_FIRST; id <= IME_HOTKEY_DSWITCH_LAST; id++)
                    {
                        uint target = 0;
                        using (RegistryKey hotKey = hotKeys.OpenSubKey(id.ToString("X8")))
                        {
                            if (hotKey != null && hotKey.GetValue("Target IME") is byte[] targetBytes && targetBytes.Length == 4)
                            {
                                target = BitConverter.ToUInt32(targetBytes, 0);
                            }
                        }
                        if (target == BitConverter.ToUInt32(m_layoutBytes, 0))
                        {
                            hotkeyId = id.ToString("X8");
                            break;
                        }
                        if (target == 0 && hotkeyId == null)
                        {
                            hotkeyId = id.ToString("X8");
                        }
                    }
                    if (hotkeyId == null)
                    {
                        return false;
                    }
                    using (RegistryKey hotKey = hotKeys.CreateSubKey(hotkeyId))
                    {
                        hotKey.SetValue("Key Modifiers", m_ctrlShiftModifiers, RegistryValueKind.Binary);
                        hotKey.SetValue("Virtual Key", m_virtualKey0, RegistryValueKind.Binary);
                        hotKey.SetValue("Target IME", m_layoutBytes, RegistryValueKind.Binary);
                    }
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
