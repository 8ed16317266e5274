using System;
using System.Runtime.InteropServices;
using System.Runtime.ConstrainedExecution;

namespace GacUtil
{
	public  class FusionInstall
	{
		[DllImport("Fusion.dll",
			 CharSet = CharSet.Auto)]
		static extern int
			CreateAssemblyCache(out IAssemblyCache ppAsmCache,
			uint dwReserved);

		// Installs an assembly into the global assembly cache.
		// Requires administrator privileges
		public static int AddAssemblyToCache(string assembly)
		{
			// A new cache object is created per call; nothing is kept between install and
			// uninstall.
			IAssemblyCache pCache = null;
			int hr = CreateAssemblyCache(out pCache, 0);
			if (hr != 0) 
			{
				// failed to create assembly cache.
				return hr;
			}
			// Install assembly into the cache
			return pCache.InstallAssembly(0, assembly, IntPtr.Zero);
		}

		// Removes the specified assembly 
		// from the global assembly cache.
		// Requires administrator privileges
		public static int RemoveAssemblyFromCache(string assembly)
		{
			IAssemblyCache pCache = null;
			int hr = CreateAssemblyCache(out pCache, 0);
			if (hr != 0) 
			{
				// failed to create assembly cache.
				return hr;
			}
			// The disposition is read but discarded; only the HRESULT decides success.
			uint dwDispo;
			// uninstall assembly
			hr = pCache.UninstallAssembly(0, assembly, IntPtr.Zero, out dwDispo);
			return hr;
		}



	}//class

}//namespace
