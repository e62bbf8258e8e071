/*
 * Declares an imported dispatch interface for a connection object with only three members: a
 * lookup by id and two close calls. Each is invoked through IDispatch by the DispId given.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Interop.SAPFEWSELib
{
	[Guid("353E0825-73D6-4E24-9722-F0DA9AC6CCC0")]
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface ISapConnectionTarget
	{
		[DispId(32029)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiComponent FindById(
			[MarshalAs(UnmanagedType.BStr)] string Id,
			[MarshalAs(UnmanagedType.Struct)][Optional] object Raise);

		/// <summary>
		/// CloseSession takes the session id as a BSTR, while CloseConnection takes no argument.
		/// </summary>
		[DispId(32811)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void CloseSession([MarshalAs(UnmanagedType.BStr)] string Id);

		[DispId(32831)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void CloseConnection();
	}
}
