using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace GacUtil
{
	/// <summary>
	/// Command requested on the command line
	/// </summary>
	public enum Command
	{
		/// <summary>
		/// Unknown must stay 0, since it is the default that triggers the help text.
		/// </summary>
		Unknown = 0,
		Install = 1,
		Uninstall = 2
	}//COMMAND
	
	/// <summary>
	/// GAC is implemented by a global Cache object,
	/// the Fusion team defines several methods that manipulate the Cache
	/// </summary>
	[ComImport,
	GuidAttribute("e707dcde-d1cd-11d2-bab9-00c04f8eceae"),
	InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
	internal interface IAssemblyCache
	{
		/// <summary>
		/// Methods must stay in this exact order, since COM calls them by vtable slot, not by name.
		/// </summary>
		[PreserveSig]
			int UninstallAssembly(uint dwFlags, [MarshalAs(UnmanagedType.LPWStr)] string pszAssemblyName,
			IntPtr pvReserved, out uint pulDisposition);
		/// <summary>
		/// PreserveSig makes each method return its HRESULT instead of throwing, which the callers
		/// rely on.
		/// </summary>
		[PreserveSig]
			int QueryAssemblyInfo(uint dwFlags, [MarshalAs(UnmanagedType.LPWStr)] string pszAssemblyName,
			IntPtr pAsmInfo);
		[PreserveSig]
			int CreateAssemblyCacheItem(uint dwFlags, IntPtr pvReserved,
			out IntPtr ppAsmItem, [MarshalAs(UnmanagedType.LPWStr)] string pszAssemblyName);
		[PreserveSig]
			int CreateAssemblyScavenger(out object ppAsmScavenger);
		[PreserveSig]
			int InstallAssembly(uint dwFlags,
			[MarshalAs(UnmanagedType.LPWStr)] string pszManifestFilePath, IntPtr pvReserved);
	}//INTERFACE
}//NAMESPACE
