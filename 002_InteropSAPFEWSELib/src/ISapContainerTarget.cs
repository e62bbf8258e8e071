/*
 * Declares an imported dispatch interface whose single member, FindById (DispId 32029), looks up a
 * child component by a BSTR id, with an optional VARIANT Raise argument.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Interop.SAPFEWSELib
{
	[Guid("5F0AFDC9-3E07-43E3-8F51-BA6CFE9FA189")]
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface ISapContainerTarget
	{
		[DispId(32029)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiComponent FindById(
			[MarshalAs(UnmanagedType.BStr)] string Id,
			[MarshalAs(UnmanagedType.Struct)][Optional] object Raise);
	}
}
