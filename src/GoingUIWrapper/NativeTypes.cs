using System.Runtime.InteropServices;
using std;

// The engine's native types as the signatures in Module1 use them. Each is opaque unless the managed
// code reads inside it; the ones read through a pointer keep the size that reading needs.

/// <summary>
/// The engine's UI services. The pointer the engine passes is never read; GoingKernelRootStorage keeps
/// the configs the UI layer reads.
/// </summary>
internal struct GoingUIServices
{
    internal static class GoingKernelRootStorage
    {
        /// <summary>The skin folder name and the status-bar order of the last configs stored.</summary>
        internal static string Skin = "", StatusOrder = "";

        /// <summary>Copies the configs, so the engine's buffers need only live for this call.</summary>
        internal static unsafe void SetConfigs(z* configs)
        {
            Skin = new string(configs->skin);
            StatusOrder = new string(configs->statusOrder);
        }
    }
}

internal struct IGoingServerServices { }
internal struct IGoingUIServices { }
internal struct HWND__ { }
internal struct CompositionWindow { }
internal struct NotificationWindow { }
internal struct StatusWindow { }
internal struct CandidateWindow { }
internal struct _EXCEPTION_POINTERS { }
internal struct _s__ThrowInfo { }
internal struct AVFolder { }
internal struct exception { }

/// <summary>Holds the GCHandle slot (see Module1.AllocHandle).</summary>
[StructLayout(LayoutKind.Sequential, Size = 8)]
internal struct LanguageSupport { }

internal enum __enative_startup_state { }

internal static class Progress
{
    internal enum State { }
}

/// <summary>Names this module for Module1.GetThisModuleHandle.</summary>
internal class ThisModule { }

namespace b
{
    internal struct be { }
}
