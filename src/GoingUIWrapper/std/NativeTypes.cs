using System.Runtime.InteropServices;

namespace std
{
	/// <summary>
	/// The engine's configs, as far as the UI layer reads them: zero-terminated UTF-16 strings, the
	/// skin folder name under the install folder's Skin and the status-bar order ("0,1,2,...").
	/// </summary>
	[StructLayout(LayoutKind.Sequential)]
	internal unsafe struct z
	{
		public char* skin;
		public char* statusOrder;
	}

	/// <summary>Two ints, filled by Module1.GetSelectedIndexOf2DCandidate.</summary>
	[StructLayout(LayoutKind.Sequential, Size = 8)]
	internal struct ac { }

	internal struct h { }
	internal struct i { }
	internal struct ae { }
	internal struct al { }
	internal struct am { }
	internal struct ao { }
	internal struct au { }
	internal struct an { }
	internal struct ap { }
}
