/*
 * Declares an imported, dispatch-only COM interface for a context-menu object, with the shared
 * focus, highlight, state-dump and context-menu members, the lookup family, and a parameterless
 * Select. Every member is reached through IDispatch by its DispId. The lookups come in pairs: one
 * pair returns a single GuiComponent and the other returns a GuiComponentCollection. Within each
 * pair, the Ex form takes the type as an int instead of a string.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Interop.SAPFEWSELib
{
	/// <summary>
	/// The Guid identifies this interface when the runtime queries a COM object for it. A mismatch
	/// makes the cast fail.
	/// </summary>
	[Guid("6A16F08E-1100-41E8-BCB2-C399A02B5DB2")]
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface ISapContextMenuTarget
	{
		[DispId(32024)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void SetFocus();

		[DispId(32039)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		sbyte Visualize(
			bool On,
			[MarshalAs(UnmanagedType.Struct)][Optional] object InnerObject);

		[DispId(31194)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);

		[DispId(32068)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void ShowContextMenu();

		/// <summary>
		/// FindById matches on a BSTR id. Raise is an optional VARIANT that callers may omit.
		/// </summary>
		[DispId(32029)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiComponent FindById(
			[MarshalAs(UnmanagedType.BStr)] string Id,
			[MarshalAs(UnmanagedType.Struct)][Optional] object Raise);

		[DispId(32026)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiComponent FindByName(
			[MarshalAs(UnmanagedType.BStr)] string Name,
			[MarshalAs(UnmanagedType.BStr)] string Type);

		[DispId(32034)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiComponent FindByNameEx(
			[MarshalAs(UnmanagedType.BStr)] string Name,
			int Type);

		/// <summary>
		/// The collection-returning lookups use DispIds 32035 and 32036, next to 32034 for
		/// FindByNameEx.
		/// </summary>
		[DispId(32035)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiComponentCollection FindAllByName(
			[MarshalAs(UnmanagedType.BStr)] string Name,
			[MarshalAs(UnmanagedType.BStr)] string Type);

		[DispId(32036)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiComponentCollection FindAllByNameEx(
			[MarshalAs(UnmanagedType.BStr)] string Name,
			int Type);

		/// <summary>
		/// Select takes no arguments. DispId 33300 is used by no other interface shown.
		/// </summary>
		[DispId(33300)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void Select();
	}
}
