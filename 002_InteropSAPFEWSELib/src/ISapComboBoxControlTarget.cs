/*
 * Declares an imported, dispatch-only COM interface that exposes focus, highlight, state-dump and
 * context-menu calls, child lookups by id or name, and a FireSelected call on an unmanaged object.
 * Calls are bound by DispId rather than by name, and the shared members reuse the same ids as in
 * the sibling interfaces; for example, FindById is 32029 in each interface that declares it.
 * Changing a DispId silently sends the call to another unmanaged member instead of failing at
 * compile time.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Interop.SAPFEWSELib
{
	/// <summary>
	/// A COM object can only be cast to this interface if it accepts this Guid as an interface id.
	/// </summary>
	[Guid("6E824989-726A-45EE-9FF0-52DC1A41D8D4")]
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FDispatchable)]
	[InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface ISapComboBoxControlTarget
	{
		[DispId(32024)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void SetFocus();

		/// <summary>
		/// Visualize passes On as a bool and InnerObject as an optional VARIANT, and returns an
		/// sbyte.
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
		/// The Id is marshaled as a BSTR and Raise as an optional VARIANT. The result is wrapped as
		/// a GuiComponent interface reference.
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
		/// These return a GuiComponentCollection, where FindByName and FindByNameEx return a single
		/// GuiComponent.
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
		/// The three context-menu selectors differ only in the string they pass: a function code, a
		/// text, or a position description, each as a BSTR.
		/// </summary>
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
		/// FireSelected, with DispId 6, is the one member that sets this interface apart from the
		/// other control interfaces shown.
		/// </summary>
		[DispId(6)]
		[MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
		void FireSelected();
	}
}
