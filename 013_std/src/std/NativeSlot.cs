/*
 * Describes a 24-byte, sequentially laid out native value type whose Copy and Destroy entry points
 * pass raw pointers on to Module1.us and Module1.ut.
 */
using System.CodeDom.Compiler;
using System.Drawing;
using System.Resources;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace std
{
	[NativeCppClass]
	[UnsafeValueType]
	[StructLayout(LayoutKind.Sequential, Size=24)]
	internal struct NativeSlot
	{
		[SpecialName]
		public unsafe static void Copy(NativeSlot* A_0, NativeSlot* A_1)
		{
			Module1.us(A_0, A_1);
		}

		[SpecialName]
		public unsafe static void Destroy(NativeSlot* A_0)
		{
			Module1.ut(A_0);
		}
	}
}
