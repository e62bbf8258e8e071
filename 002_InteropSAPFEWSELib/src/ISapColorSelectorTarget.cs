/*
 * Declares a dispatch-only COM interface that .NET imports rather than implements, for calling
 * focus, highlight, state-dump, context-menu, child-lookup and selection-change members on an
 * unmanaged object. Each call goes through IDispatch using the member's DispId, so the numbers
 * decide which unmanaged member runs, not the C# names or their order. Strings cross as BSTRs,
 * object parameters as VARIANTs, and returned objects come back as COM interface references.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Interop.SAPFEWSELib
{
	/// <summary>
	/// The Guid has to match the interface id the unmanaged object answers to, or casting a COM
	/// object to this interface fails.
	/// </summary>
	[Guid("040BE9E2-2698-4B84-823B-E67A674E0DDE")]
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface ISapColorSelectorTarget
	{
		[DispId(32024)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void SetFocus();

		/// <summary>
		/// InnerObject is an optional VARIANT here, but DumpState takes a parameter of the same
		/// name as a BSTR. The result comes back as a signed byte.
		/// </summary>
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
		/// Raise is an optional VARIANT that callers may leave out.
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

		/// <summary>
		/// The Ex lookups take Type as an int, where FindByName and FindAllByName take it as a
		/// string.
		/// </summary>
		[DispId(32034)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		GuiComponent FindByNameEx(
			[MarshalAs(UnmanagedType.BStr)] string Name,
			int Type);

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

		[DispId(34100)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void SelectContextMenuItem([MarshalAs(UnmanagedType.BStr)] string FunctionCode);

		[DispId(34101)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void SelectContextMenuItemByText([MarshalAs(UnmanagedType.BStr)] string Text);

		[DispId(34102)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void SelectContextMenuItemByPosition([MarshalAs(UnmanagedType.BStr)] string PositionDesc);

		/// <summary>
		/// This is the only member not shared with the sibling interfaces. Its DispId of 1 lies
		/// outside the 31194 to 34102 range the shared members use.
		/// </summary>
		[DispId(1)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void ChangeSelection(int i);
	}
}
