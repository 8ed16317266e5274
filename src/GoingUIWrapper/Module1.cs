/*
 * Connects native callers to the managed UI and runs this module's own load and unload
 * bookkeeping. Native callbacks are forwarded to the UiLayer singleton, and the composition,
 * notification and status forms are driven through UIWrapperBase<T>.Instance(), with char* text
 * turned into managed strings along the way. Initialize increments hk. Cleanup and DomainUnload
 * decrement it and call op once it reaches zero. A GCHandle kept in each LanguageSupport holds the
 * error message for the load phase that is running. At-exit tables are 256-byte blocks from
 * AllocHGlobal, stored through _encode_pointer and guarded by a reference-counted lock.
 */
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;
using System.Windows.Forms;
using b;
using GOForms;
using GOForms.GOWidgets;
using std;

internal partial class Module1
{
	/// <summary>
	/// FixedAddressValueType keeps this static at one fixed address, so unmanaged code can keep a
	/// pointer to it. ResetModuleInitState writes state 0 back into it.
	/// </summary>
	[FixedAddressValueType]
	internal static Progress.State s_moduleInitState;

	/// <summary>
	/// Cleared only by ResetIsDefaultDomain among the methods here.
	/// </summary>
	[FixedAddressValueType]
	internal static bool s_isDefaultDomain;

	[FixedAddressValueType]
	internal static Progress.State s_processInitState;

	[FixedAddressValueType]
	internal static Progress.State s_domainInitState;

	/// <summary>
	/// DomainUnload swaps 1 into this with Interlocked.Exchange and runs its body only when the old
	/// value was 0. Repeated or concurrent unload events therefore tear down once, until
	/// ResetUninitialized writes 0 again.
	/// </summary>
	[FixedAddressValueType]
	internal static int s_uninitialized;

	/// <summary>
	/// While this is 0, DomainUnload returns without doing anything. ResetRegisteredForUnload puts
	/// it back to 0.
	/// </summary>
	[FixedAddressValueType]
	internal static int s_registeredForUnload;

	[FixedAddressValueType]
	internal static Progress.State s_vtableInitState;

	/// <summary>
	/// _initatexit_app_domain sets this to 32 for a 256-byte block, which gives 8 bytes per entry,
	/// one function pointer each.
	/// </summary>
	[FixedAddressValueType]
	internal static ulong __exit_list_size_app_domain;

	/// <summary>
	/// Holds the start of the app-domain exit table in the form returned by _encode_pointer, not as
	/// a raw address. It must go back through _decode_pointer before it is used.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static delegate*<void>* __onexitbegin_app_domain;

	/// <summary>
	/// Set equal to the begin pointer when the table is created, so begin == end marks a table with
	/// no entries yet.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static delegate*<void>* __onexitend_app_domain;

	/// <summary>
	/// Counts AddAtExitLockRef calls that no ReleaseAtExitLockRef has matched yet. When a release
	/// brings it to exactly 0, pe is called.
	/// </summary>
	[FixedAddressValueType]
	internal static int s_atExitLockRefCount;

	/// <summary>
	/// A GCHandle stored as a raw pointer. GetAtExitLockHandle turns it back into a handle, and
	/// null here means there is no handle.
	/// </summary>
	[FixedAddressValueType]
	internal unsafe static void* s_atExitLockHandle;

	/// <summary>
	/// Construct(ao*, ...) calls this to build the string at _Ptr from _Val.
	/// </summary>
	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#14", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern h* ConstructString(h* p0, h* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#11", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void DestroyString(h* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#3", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern sbyte* GetStringChars(h* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#13", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern i* ConstructWString(i* p0, char* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#19", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void DestroyWString(i* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#6", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern char* GetWStringChars(i* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??3@YAXPEAX@Z", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void delete(void* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??3@YAXPEAX@Z", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void FreeMemory(void* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#15", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern exception* ConstructException(exception* p0, exception* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#12", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void DestroyException(exception* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#5", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern h* ConstructString(h* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#1", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern h* ConstructString(h* p0, sbyte* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#18", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern i* ConstructWString(i* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#8", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern i* ConstructWString(i* p0, i* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#16", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern h* AssignString(h* p0, h* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#4", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern i* AssignWString(i* p0, i* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#7", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void ExchangeString(h* p0, h* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "#17", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void ExchangeWString(i* p0, i* p1);

	/// <summary>
	/// The @ prefix lets C# use the keyword new as a method name. It takes a byte count and returns
	/// the native block.
	/// </summary>
	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??2@YAPEAX_K@Z", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void* @new(ulong p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxQueryExceptionSize", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern int __CxxQueryExceptionSize();

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxDetectRethrow", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern int __CxxDetectRethrow(void* p0);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern h* U16ToU8(h* p0, i* p1);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern AVFolder* GetAVFolder();

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern i* QueryAVFolder(AVFolder* p0, i* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "_CxxThrowException", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void _CxxThrowException(void* p0, _s__ThrowInfo* p1);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern i* U8ToU16(i* p0, h* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxUnregisterExceptionObject", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void __CxxUnregisterExceptionObject(void* p0, int p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxExceptionFilter", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern int __CxxExceptionFilter(void* p0, void* p1, int p2, void* p3);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "_invalid_parameter_noinfo", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void _invalid_parameter_noinfo();

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "__CxxRegisterExceptionObject", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern int __CxxRegisterExceptionObject(void* p0, void* p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "?what@exception@@UEBAPEBDXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern exception* ConstructException(exception* p0, sbyte** p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??0exception@@QEAA@XZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern exception* ConstructException(exception* p0);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void* _getFiberPtrId();

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "_crt_debugger_hook", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void _amsg_exit(int p0);

	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void __security_init_cookie();

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "Sleep", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void Sleep(uint p0);

	/// <summary>
	/// Initialize calls this with the message held in the LanguageSupport handle and the caught
	/// exception.
	/// </summary>
	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??_DEBUG_STREAM_FLAG@@YXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void ThrowModuleLoadException(string p0, Exception p1);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??_EDEBUG_STREAM_FLAG@@YXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void ThrowModuleLoadException(string p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??nh_free_dbg_lk", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void RaiseModuleLoadError();

	/// <summary>
	/// Cleanup calls this when teardown itself fails. It passes the original load exception
	/// together with the teardown exception, or null for non-Exception throws.
	/// </summary>
	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??_FDEBUG_STREAM_FLAG@@YXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void ThrowNestedModuleLoadException(Exception p0, Exception p1);

	/// <summary>
	/// RegisterForUnload passes DomainUnload here as an EventHandler.
	/// </summary>
	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??_GDEBUG_STREAM_FLAG@@YXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void RegisterModuleUninitializer(EventHandler p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "_cexit", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void _cexit();

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??009DEBUG_STREAM_FLAG@@YAXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern int __FrameUnwindFilter(_EXCEPTION_POINTERS* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "terminate", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public static extern void terminate();

	/// <summary>
	/// _initatexit_m and _initatexit_app_domain send their freshly allocated tables through this
	/// before storing them.
	/// </summary>
	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??004DEBUG_STREAM_FLAG@@YAXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void* _encode_pointer(void* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??005DEBUG_STREAM_FLAG@@YAXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void* _decode_pointer(void* p0);

	[DllImport("GoingUIWrapper.dll", PreserveSig = true, CallingConvention = CallingConvention.Cdecl, EntryPoint = "??007DEBUG_STREAM_FLAG@@YAXXZ", ExactSpelling = true, SetLastError = true)]
	[SuppressUnmanagedCodeSecurity]
	[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.Unmanaged)]
	public unsafe static extern void* _encoded_null();

	/// <summary>
	/// The failure paths of the two Construct overloads are its only callers here, and they pass
	/// _Ptr as both arguments. Its body does no work.
	/// </summary>
	internal unsafe static void delete(void* t, void* x)
	{
	}

	/// <summary>
	/// Returns t and never reads x, so *t stays as it was. The three Copy methods below follow the
	/// same pattern.
	/// </summary>
	internal unsafe static CompositionWindow* CopyCompositionWindow(CompositionWindow* t, CompositionWindow* x)
	{
		return t;
	}

	internal unsafe static NotificationWindow* CopyNotificationWindow(NotificationWindow* t, NotificationWindow* x)
	{
		return t;
	}

	internal unsafe static StatusWindow* CopyStatusWindow(StatusWindow* t, StatusWindow* x)
	{
		return t;
	}

	internal unsafe static CandidateWindow* CopyCandidateWindow(CandidateWindow* t, CandidateWindow* x)
	{
		return t;
	}

	internal unsafe static IGoingUIServices* CopyUIServices(IGoingUIServices* t, IGoingUIServices* x)
	{
		return t;
	}

	/// <summary>
	/// This callback and the ones below it ignore their first pointer argument and forward to
	/// UiLayer.Instance. With U1 marshalling the native side passes the bool as a single byte,
	/// where zero is false.
	/// </summary>
	internal unsafe static void OnZhEnStateChanged(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isChinese)
	{
		UiLayer.Instance.FireZhEnStateChangedEvent(isChinese);
	}

	internal unsafe static void OnEngFullModeChanged(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isEngFullMode)
	{
		UiLayer.Instance.FireEngFuHaStateChangedEvent(isEngFullMode);
	}

	internal unsafe static void OnActiveModuleChanged(GoingUIServices* t, int activeModuleId)
	{
		UiLayer.Instance.FireActiveModuleChangedEvent(activeModuleId);
	}

	/// <summary>
	/// The configs are stored before the event fires, so handlers of the reloaded event already
	/// read the new configs from GoingKernelRootStorage.
	/// </summary>
	internal unsafe static void OnKernelReloaded(GoingUIServices* t, z* configs)
	{
		GoingUIServices.GoingKernelRootStorage.SetConfigs(configs);
		UiLayer.Instance.FireKernelReloadedEvent();
	}

	/// <summary>
	/// Stores the configs the same way OnKernelReloaded does, but fires no event. Listeners learn
	/// of the change only when they next read the storage.
	/// </summary>
	internal unsafe static void SetKernelConfigs(GoingUIServices* t, z* configs)
	{
		GoingUIServices.GoingKernelRootStorage.SetConfigs(configs);
	}

	/// <summary>
	/// Wraps the raw window handle in an IntPtr. A null handle becomes IntPtr.Zero.
	/// </summary>
	internal unsafe static void SetImeWindow(GoingUIServices* t, HWND__* imeWnd)
	{
		UiLayer.Instance.ImeWnd = new IntPtr(imeWnd);
	}

	internal unsafe static void OnKernelInitialized(GoingUIServices* t)
	{
		UiLayer.Instance.FireKernelInitializedEvent();
	}

	/// <summary>
	/// Returns the UI's current selection index straight to the native caller, without a range
	/// check here.
	/// </summary>
	internal unsafe static int GetSelectedCandidateIndex(GoingUIServices* t)
	{
		return UiLayer.Instance.SelectedIndexOf1DCandidate;
	}

	/// <summary>
	/// new string(char*) copies up to the first null char, and a null pointer gives an empty
	/// string. Both pieces of text are copied before the event fires, so handlers never touch
	/// native memory.
	/// </summary>
	internal unsafe static void OnWordComplete(GoingUIServices* t, char* text, char* pcode)
	{
		UiLayer.Instance.FireWordCompleteEvent(new string(text), new string(pcode));
	}

	internal unsafe static void OnOutputFilterChanged(GoingUIServices* t, G9OutputFilterId activeOutputFilterId)
	{
		UiLayer.Instance.FireOutputFilterChangedEvent(activeOutputFilterId);
	}

	/// <summary>
	/// The native side pulls the suggested filter from the UI, while OnOutputFilterChanged pushes
	/// the active one the other way.
	/// </summary>
	internal unsafe static G9OutputFilterId GetSuggestedOutputFilterId(GoingUIServices* t)
	{
		return UiLayer.Instance.SuggestOutputFilterID;
	}

	internal unsafe static void OnReplaceReturnToF9Changed(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isReplaceReturnToF9)
	{
		UiLayer.Instance.FireReplaceReturnToF9ChangedEvent(isReplaceReturnToF9);
	}

	internal unsafe static void OnTtsOnOffChanged(GoingUIServices* t, [MarshalAs(UnmanagedType.U1)] bool isTTSOn)
	{
		UiLayer.Instance.FireTTSOnOffChangedEvent(isTTSOn);
	}

	/// <summary>
	/// Each of the six pointers is copied into its own managed string in parameter order, so the
	/// native caller must pass six null-terminated buffers.
	/// </summary>
	internal unsafe static void SetRegistration(GoingUIServices* t, char* userName, char* buildDate, char* productSN, char* diskSerialNumber, char* expiredDate, char* isModifyDate)
	{
		UiLayer.Instance.SetRegistration(new string(userName), new string(buildDate), new string(productSN), new string(diskSerialNumber), new string(expiredDate), new string(isModifyDate));
	}

	internal unsafe static void ActivateUI(GoingUIServices* t)
	{
		UiLayer.Instance.UIManager.Activate();
	}

	/// <summary>
	/// Reads the first pointer-sized field of t and passes that pointer to delete. The storage
	/// address must therefore sit at offset 0 of the structure.
	/// </summary>
	internal unsafe static void ReleaseStorage(an* t)
	{
		Module1.delete(*(void**)t);
	}

	internal unsafe static void ReleaseStorage(ap* t)
	{
		Module1.delete(*(void**)t);
	}

	/// <summary>
	/// The element count in the third parameter is ignored, and only the pointer is released. The
	/// two overloads below do the same.
	/// </summary>
	internal unsafe static void Deallocate(am* t, al* _Ptr, ulong __unnamed001)
	{
		Module1.delete(_Ptr);
	}

	internal unsafe static void Deallocate(ao* t, h* _Ptr, ulong __unnamed001)
	{
		Module1.delete(_Ptr);
	}

	internal unsafe static void Deallocate(au* t, ae* _Ptr, ulong __unnamed001)
	{
		Module1.delete(_Ptr);
	}

	/// <summary>
	/// Follows the same pattern as the ao overload below, but calls jr with _Ptr and _Val instead
	/// of ConstructString.
	/// </summary>
	internal unsafe static void Construct(am* t, al* _Ptr, al* _Val)
	{
		// If construction throws, constructed stays false and the finally block hands the slot to delete.
		// A null _Ptr skips construction but still counts as success.
		bool constructed = false;
		try
		{
			if (_Ptr != null)
			{
				jr(_Ptr, _Val);
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				Module1.delete(_Ptr, _Ptr);
			}
		}
	}

	/// <summary>
	/// Passes _Ptr and _Val to the native ConstructString. It follows the same null and failure
	/// rules as the overload above.
	/// </summary>
	internal unsafe static void Construct(ao* t, h* _Ptr, h* _Val)
	{
		bool constructed = false;
		try
		{
			if (_Ptr != null)
			{
				ConstructString(_Ptr, _Val);
			}
			constructed = true;
		}
		finally
		{
			if (!constructed)
			{
				Module1.delete(_Ptr, _Ptr);
			}
		}
	}

	/// <summary>
	/// Each composition method below calls UIWrapperBase&lt;IMECompRichForm&gt;.Instance() on every
	/// call and does not cache the form in this class.
	/// </summary>
	internal static void SetCompCaretX(int index)
	{
		UIWrapperBase<IMECompRichForm>.Instance().SetCaretX(index);
	}

	internal static void SetCompHighlight(int start, int length)
	{
		UIWrapperBase<IMECompRichForm>.Instance().SetHighlight(start, length);
	}

	internal static void ShowCompWindow()
	{
		UIWrapperBase<IMECompRichForm>.Instance().Show();
	}

	/// <summary>
	/// Passes the coordinates to RequestSetLocation instead of setting a Location property
	/// directly.
	/// </summary>
	internal static void SetCompLocation(int x, int y)
	{
		UIWrapperBase<IMECompRichForm>.Instance().RequestSetLocation(x, y);
	}

	/// <summary>
	/// The font name arrives as a null-terminated char* and is copied into a managed string before
	/// it reaches the form.
	/// </summary>
	internal unsafe static void SetCompFont(int fontHeight, char* fontName)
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

	/// <summary>
	/// The form returned is discarded. This call is made only for what Instance() does when it
	/// runs.
	/// </summary>
	internal static void EnsureCompWindow()
	{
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

	internal unsafe static void SetCompWordBoundary(char* lpStr)
	{
		UIWrapperBase<IMECompRichForm>.Instance().SetWordBoundary(new string(lpStr));
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsCompWindowVisible()
	{
		return UIWrapperBase<IMECompRichForm>.Instance().Visible;
	}

	/// <summary>
	/// Checks Visible first, so calling this while the window is hidden leaves it hidden and does
	/// not raise it.
	/// </summary>
	internal static void BringCompWindowToFront()
	{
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

	/// <summary>
	/// True when the calling thread's id differs from g_uiNativeThreadID in UIWrapperSharedData.
	/// Callers use this to tell whether they are on the thread that thread id belongs to.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool NeedToRenewUI()
	{
		return Module1.GetCurrentThreadId() != UIWrapperSharedData.g_uiNativeThreadID;
	}

	internal static void EnsureNotifyController()
	{
		UIWrapperBase<IMENotifyController>.Instance();
	}

	internal unsafe static void SetNotifyString(char* notify)
	{
		UIWrapperBase<IMENotifyController>.Instance().SetNotifyStr(new string(notify));
	}

	/// <summary>
	/// Reads the static IsInitialized flag and does not call Instance(), so this check does not go
	/// through Instance().
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsStatusFormInitialized()
	{
		return UIWrapperBase<IMEStatusForm>.IsInitialized();
	}

	internal static void SetStatusFormInitialized([MarshalAs(UnmanagedType.U1)] bool isInitialized)
	{
		UIWrapperBase<IMEStatusForm>.SetIsInitialized(isInitialized);
	}

	internal static void SetStatusLocation(int x, int y)
	{
		UIWrapperBase<IMEStatusForm>.Instance().RequestSetLocation(x, y);
	}

	/// <summary>
	/// Calls Show only when Visible is false. ShowStatusForm below calls Show every time.
	/// </summary>
	internal static void ShowStatusFormIfHidden()
	{
		if (!UIWrapperBase<IMEStatusForm>.Instance().Visible)
		{
			UIWrapperBase<IMEStatusForm>.Instance().Show();
		}
	}

	internal static void ShowStatusForm()
	{
		UIWrapperBase<IMEStatusForm>.Instance().Show();
	}

	internal static void BringStatusFormToFront()
	{
		if (UIWrapperBase<IMEStatusForm>.Instance().Visible)
		{
			UIWrapperBase<IMEStatusForm>.Instance().SetWindowToFront();
		}
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsStatusFormVisible()
	{
		return UIWrapperBase<IMEStatusForm>.Instance().Visible;
	}

	internal static void HideStatusForm()
	{
		UIWrapperBase<IMEStatusForm>.Instance().Hide();
	}

	/// <summary>
	/// Builds a new client wrapper around serverServices on each call and gives it to the status
	/// form.
	/// </summary>
	internal unsafe static void SetImeClientWrapper(IGoingServerServices* serverServices)
	{
		UIWrapperBase<IMEStatusForm>.Instance().SetGOImeClientClrWrapper(new GOImeClientClrWrapperImpl(serverServices));
	}

	/// <summary>
	/// Trace of the checks: if __native_dllmain_reason is uint.MaxValue the result is true.
	/// Otherwise, if __native_vcclrit_reason is not uint.MaxValue the result is true. Otherwise the
	/// result is true only when the dllmain reason is neither 0 nor 1. For example, reason 1 with
	/// the vcclrit reason at uint.MaxValue gives false, and reason 2 gives true.
	/// </summary>
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsSafeToRunManagedCode()
	{
		return Module1.__native_dllmain_reason == uint.MaxValue
			|| Module1.__native_vcclrit_reason != uint.MaxValue
			|| (Module1.__native_dllmain_reason != 1u && Module1.__native_dllmain_reason != 0u);
	}

	/// <summary>
	/// Ignores cookie and always returns 0.
	/// </summary>
	internal unsafe static int DoNothing(void* cookie)
	{
		GC.KeepAlive(2147483647);
		return 0;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool NeedsInitialization()
	{
		// True when nu() holds and hg is false. It is also true when nv() holds, hj is false and
		// __native_startup_state is 0. Otherwise it is false.
		return (Module1.nu() && !Module1.hg) || (Module1.nv() && !Module1.hj && Module1.__native_startup_state == 0);
	}

	/// <summary>
	/// Each Reset method below clears exactly one static, to 0 or false. None of them clears
	/// another, so a caller must call every one it needs.
	/// </summary>
	internal static void ResetRegisteredForUnload()
	{
		Module1.s_registeredForUnload = 0;
	}

	internal static void ResetUninitialized()
	{
		Module1.s_uninitialized = 0;
	}

	internal static void ResetIsDefaultDomain()
	{
		Module1.s_isDefaultDomain = false;
	}

	internal static void ResetModuleInitState()
	{
		Module1.s_moduleInitState = (Progress.State)0;
	}

	internal static void ResetDomainInitState()
	{
		Module1.s_domainInitState = (Progress.State)0;
	}

	internal static void ResetVtableInitState()
	{
		Module1.s_vtableInitState = (Progress.State)0;
	}

	internal static void ResetProcessInitState()
	{
		Module1.s_processInitState = (Progress.State)0;
	}

	/// <summary>
	/// The phase message is stored before nx runs, so anything that reads GetHandleTarget after a
	/// failure in nx gets this text.
	/// </summary>
	internal unsafe static void InitializeDefaultDomain(LanguageSupport* t)
	{
		Module1.SetHandleTarget((be*)t, "The C++ module failed to load while attempting to initialize the default appdomain.\n");
		Module1.nx();
	}

	/// <summary>
	/// Sets this phase's message first, then registers DomainUnload so it runs when the module
	/// uninitializes.
	/// </summary>
	[DebuggerStepThrough]
	internal unsafe static void RegisterForUnload(LanguageSupport* t)
	{
		Module1.SetHandleTarget((be*)t, "The C++ module failed to load during registration for the unload events.\n");
		Module1.RegisterModuleUninitializer(new EventHandler(Module1.DomainUnload));
	}

	internal static void UninitializeAppDomain()
	{
		Module1._app_exit_callback();
	}

	/// <summary>
	/// Runs _exit_callback first and clears hg. Only if hn is set does it call _cexit, then reset
	/// __native_startup_state to 0 and clear hn, in that order. It clears hj on every call, ignores
	/// cookie and returns 0.
	/// </summary>
	internal unsafe static int UninitializeDefaultDomain(void* cookie)
	{
		Module1._exit_callback();
		Module1.hg = false;
		if (Module1.hn)
		{
			Module1._cexit();
			Module1.__native_startup_state = (__enative_startup_state)0;
			Module1.hn = false;
		}
		Module1.hj = false;
		return 0;
	}

	/// <summary>
	/// Example: two successful Initialize calls leave hk at 2. One unload decrements it to 1, runs
	/// _app_exit_callback and skips op. Only a decrement that reaches 0 calls op, and it does so
	/// after the app-domain exit callbacks have run.
	/// </summary>
	[PrePrepareMethod]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal static void DomainUnload(object source, EventArgs arguments)
	{
		if (Module1.s_registeredForUnload != 0 && Interlocked.Exchange(ref Module1.s_uninitialized, 1) == 0)
		{
			bool lastReference = Interlocked.Decrement(ref Module1.hk) == 0;
			Module1._app_exit_callback();
			if (lastReference)
			{
				Module1.op();
			}
		}
	}

	/// <summary>
	/// Undoes Initialize's increment of hk and runs the app-domain teardown, calling op only when
	/// hk reaches 0. If teardown throws, the teardown error is paired with the original load
	/// exception through ThrowNestedModuleLoadException.
	/// </summary>
	[DebuggerStepThrough]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal unsafe static void Cleanup(LanguageSupport* t, Exception innerException)
	{
		try
		{
			bool lastReference = Interlocked.Decrement(ref Module1.hk) == 0;
			Module1.UninitializeAppDomain();
			if (lastReference)
			{
				Module1.op();
			}
		}
		catch (Exception ex)
		{
			Module1.ThrowNestedModuleLoadException(innerException, ex);
		}
		catch
		{
			Module1.ThrowNestedModuleLoadException(innerException, null);
		}
	}

	/// <summary>
	/// Sets the general load-failure message, increments hk, then calls ol(t). If anything throws,
	/// it reports the message the handle holds at catch time. Any SetHandleTarget call made before
	/// the failure therefore decides the reported text.
	/// </summary>
	[DebuggerStepThrough]
	[ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)]
	internal unsafe static void Initialize(LanguageSupport* t)
	{
		// incremented records whether hk was incremented. The catch blocks use it to decide whether
		// Cleanup must undo that increment before rethrowing.
		bool incremented = false;
		// Makes the outer try a constrained execution region, so the catch blocks and the
		// ReliabilityContract methods they call are prepared before the try body runs.
		RuntimeHelpers.PrepareConstrainedRegions();
		try
		{
			Module1.SetHandleTarget((be*)t, "The C++ module failed to load.\n");
			// The increment sits in a finally block of an empty try inside a constrained region. A
			// thread abort therefore cannot land between the increment and setting incremented, so
			// the count and incremented always agree.
			RuntimeHelpers.PrepareConstrainedRegions();
			try
			{
			}
			finally
			{
				Interlocked.Increment(ref Module1.hk);
				incremented = true;
			}
			Module1.ol(t);
		}
		catch (Exception ex)
		{
			if (incremented)
			{
				Module1.Cleanup(t, ex);
			}
			// Cleanup has already run at this point when the increment happened, so hk is back to
			// its old value before the load exception is raised.
			Module1.ThrowModuleLoadException(Module1.GetHandleTarget((be*)t), ex);
		}
		catch
		{
			// Handles throws that are not System.Exception and reports them with a null inner
			// exception.
			if (incremented)
			{
				Module1.Cleanup(t, null);
			}
			Module1.ThrowModuleLoadException(Module1.GetHandleTarget((be*)t), null);
		}
	}

	/// <summary>
	/// Puts a fresh GCHandle into the first pointer-sized slot of t. SetHandleTarget and
	/// GetHandleTarget read that slot back as a GCHandle, so they need this first, and
	/// DestroyLanguageSupport must free it.
	/// </summary>
	internal unsafe static LanguageSupport* ConstructLanguageSupport(LanguageSupport* t)
	{
		Module1.AllocHandle((be*)t);
		return t;
	}

	internal unsafe static void DestroyLanguageSupport(LanguageSupport* t)
	{
		Module1.FreeHandle((be*)t);
	}

	[DebuggerStepThrough]
	internal unsafe static be* AllocHandle(be* t)
	{
		*(void**)t = ((IntPtr)GCHandle.Alloc(null)).ToPointer();
		return t;
	}

	[DebuggerStepThrough]
	internal unsafe static void FreeHandle(be* t)
	{
		// Turns the stored pointer back into a GCHandle and frees it, then writes 8 zero bytes
		// into the slot as a long.
		GCHandle gcHandle = (GCHandle)new IntPtr(*(void**)t);
		gcHandle.Free();
		*(long*)t = 0L;
	}

	/// <summary>
	/// Replaces the handle's target with message and drops any earlier message. It returns x so
	/// calls can be chained.
	/// </summary>
	[DebuggerStepThrough]
	internal unsafe static be* SetHandleTarget(be* x, string message)
	{
		GCHandle gcHandle = (GCHandle)new IntPtr(*(void**)x);
		gcHandle.Target = message;
		return x;
	}

	/// <summary>
	/// Casts the target to string. Only SetHandleTarget assigns targets here, so the cast holds,
	/// and it returns null if no message has been set since AllocHandle.
	/// </summary>
	internal unsafe static string GetHandleTarget(be* t)
	{
		GCHandle gcHandle = (GCHandle)new IntPtr(*(void**)t);
		return (string)gcHandle.Target;
	}

	/// <summary>
	/// Returns ValueType so that a boxed GCHandle can stand for "present" and null for "no handle".
	/// </summary>
	[DebuggerStepThrough]
	internal unsafe static ValueType GetAtExitLockHandle()
	{
		ValueType result;
		if (Module1.s_atExitLockHandle != null)
		{
			result = GCHandle.FromIntPtr(new IntPtr(Module1.s_atExitLockHandle));
		}
		else
		{
			result = null;
		}
		return result;
	}

	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool IsAtExitLockInitialized()
	{
		// True whenever pd() returns a non-null value.
		return Module1.pd() != null;
	}

	/// <summary>
	/// Trace for the first call: the lock is not yet initialized, so a new object goes to pc,
	/// s_atExitLockHandle is nulled and the count is set to 0. The increment then leaves the count
	/// at 1. Later calls only increment.
	/// </summary>
	[DebuggerStepThrough]
	internal unsafe static void AddAtExitLockRef()
	{
		if (!Module1.IsAtExitLockInitialized())
		{
			object o = new object();
			Module1.s_atExitLockHandle = null;
			Module1.pc(o);
			Module1.s_atExitLockRefCount = 0;
		}
		Module1.s_atExitLockRefCount++;
	}

	[DebuggerStepThrough]
	[return: MarshalAs(UnmanagedType.U1)]
	internal static bool AcquireAtExitLock()
	{
		// The reference is counted even when the return value is false, because AddAtExitLockRef
		// always increments.
		Module1.AddAtExitLockRef();
		return Module1.IsAtExitLockInitialized();
	}

	/// <summary>
	/// Example: two AddAtExitLockRef calls make the count 2. The first release leaves 1, and the
	/// second reaches 0 and calls pe. Only an exact 0 triggers pe.
	/// </summary>
	[DebuggerStepThrough]
	internal static void ReleaseAtExitLockRef()
	{
		Module1.s_atExitLockRefCount--;
		if (Module1.s_atExitLockRefCount == 0)
		{
			Module1.pe();
		}
	}

	/// <summary>
	/// Allocates a 256-byte block and stores its encoded pointer in both hx and hy, with 32 in hw,
	/// then returns 1. If the lock is not acquired it returns 0 and leaves all three statics
	/// unchanged.
	/// </summary>
	[DebuggerStepThrough]
	internal unsafe static int _initatexit_m()
	{
		int result = 0;
		if (Module1.AcquireAtExitLock())
		{
			Module1.hx = (delegate*<void>*)Module1._encode_pointer(Marshal.AllocHGlobal(256).ToPointer());
			Module1.hy = Module1.hx;
			Module1.hw = 32uL;
			result = 1;
		}
		return result;
	}

	/// <summary>
	/// Same shape as _initatexit_m, but it returns 1 even when the lock is not acquired. In that
	/// case the table statics keep whatever they held before.
	/// </summary>
	[DebuggerStepThrough]
	internal unsafe static int _initatexit_app_domain()
	{
		if (Module1.AcquireAtExitLock())
		{
			Module1.__onexitbegin_app_domain = (delegate*<void>*)Module1._encode_pointer(Marshal.AllocHGlobal(256).ToPointer());
			Module1.__onexitend_app_domain = Module1.__onexitbegin_app_domain;
			Module1.__exit_list_size_app_domain = 32uL;
		}
		return 1;
	}

	[DebuggerStepThrough]
	internal static ModuleHandle GetThisModuleHandle()
	{
		// ThisModule is used only to reach the module that contains this code, so the handle
		// belongs to this module and not to any caller's module.
		return typeof(ThisModule).Module.ModuleHandle;
	}

	[DebuggerStepThrough]
	internal unsafe static delegate*<void*> ResolveMethod(delegate*<void*> methodToken)
	{
		ModuleHandle moduleHandle = Module1.GetThisModuleHandle();
		// The pointer value is not a real address. It is narrowed to an int metadata token,
		// resolved in this module, and the method's native entry point is returned as a function
		// pointer.
		IntPtr functionPointer = moduleHandle.ResolveMethodHandle((int)(nint)methodToken).GetFunctionPointer();
		return (delegate*<void*>)functionPointer.ToPointer();
	}
}
