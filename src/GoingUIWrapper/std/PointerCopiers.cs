/*
 * Two native-layout structs expose static pointer operations: Assign forwards both pointers
 * unchanged to Module1.ky, and Relocate forwards them to Module1.lv, doing nothing else.
 */
using System.Runtime.CompilerServices;
using Microsoft.VisualC;

namespace std
{
	// Others
	[NativeCppClass]
	[DebugInfoInPDB]
	[MiscellaneousBits(64)]
	internal struct PointerCopier
	{
		// Methods
		[SpecialName]
		public static unsafe void Assign(PointerCopier* t, PointerCopier* @as)
		{
			Module1.ky(t, @as);
		}
	}

	[MiscellaneousBits(64)]
	[NativeCppClass]
	[DebugInfoInPDB]
	internal struct PointerMover
	{
		// Methods
		[SpecialName]
		public static unsafe void Relocate(PointerMover* t, PointerMover* @as)
		{
			Module1.lv(t, @as);
		}
	}
}
