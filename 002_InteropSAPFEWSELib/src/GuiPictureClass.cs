/*
 * Wraps a COM class that its type library marks as creatable, exposing a GuiPicture object through
 * ISapPictureTarget and GuiPicture. Besides the focus, highlight, state dump and context menu
 * calls shared with the other wrappers, it offers lookup of child components by id or name,
 * selection of context menu entries, and click calls that take x and y coordinates. Every member
 * is extern, so results and failures come from the COM object rather than from managed code.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Interop.SAPFEWSELib
{
	[ComImport, Guid("5CCE6272-F9E6-40A4-94E7-6C7C6146CE66"), TypeLibType(TypeLibTypeFlags.FCanCreate), ClassInterface(ClassInterfaceType.None)]
	public class GuiPictureClass : ISapPictureTarget, GuiPicture
	{
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32024)]
	  public virtual extern void SetFocus();
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32039)]
	  public virtual extern sbyte Visualize([In] bool On, [Optional, MarshalAs(UnmanagedType.Struct), In] object InnerObject);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(31194)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiCollection DumpState([In, MarshalAs(UnmanagedType.BStr)] string InnerObject);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32068)]
	  public virtual extern void ShowContextMenu();
	  /// <summary>
	  /// Id travels as a BSTR and Raise is an optional VARIANT; what a failed lookup yields is
	  /// decided by the COM object, not by this wrapper.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32029)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponent FindById([In, MarshalAs(UnmanagedType.BStr)] string Id, [Optional, MarshalAs(UnmanagedType.Struct), In] object Raise);
	  /// <summary>
	  /// FindByName takes the type as a string, while FindByNameEx below takes it as an int; both
	  /// return one GuiComponent.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32026)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponent FindByName([In, MarshalAs(UnmanagedType.BStr)] string Name, [In, MarshalAs(UnmanagedType.BStr)] string Type);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32034)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponent FindByNameEx([In, MarshalAs(UnmanagedType.BStr)] string Name, [In] int Type);
	  /// <summary>
	  /// The FindAll variants return a GuiComponentCollection instead of a single component.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32035)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponentCollection FindAllByName([In, MarshalAs(UnmanagedType.BStr)] string Name, [In, MarshalAs(UnmanagedType.BStr)] string Type);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32036)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponentCollection FindAllByNameEx([In, MarshalAs(UnmanagedType.BStr)] string Name, [In] int Type);
	  /// <summary>
	  /// There are three ways to pick a context menu entry: by FunctionCode, by Text or by
	  /// PositionDesc, each passed as a BSTR with no return value.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(34100)]
	  public virtual extern void SelectContextMenuItem([In, MarshalAs(UnmanagedType.BStr)] string FunctionCode);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(34101)]
	  public virtual extern void SelectContextMenuItemByText([In, MarshalAs(UnmanagedType.BStr)] string Text);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(34102)]
	  public virtual extern void SelectContextMenuItemByPosition([In, MarshalAs(UnmanagedType.BStr)] string PositionDesc);
	  /// <summary>
	  /// These members use small DispIds starting at 1, unlike the five-digit ids shared with the
	  /// other classes in this document.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(1)]
	  public virtual extern void Click();
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(2)]
	  public virtual extern void DoubleClick();
	  /// <summary>
	  /// The x and y pairs are plain ints passed by value; the PictureArea and ControlArea variants
	  /// differ here only by DispId, so the coordinate space each expects is set by the COM object.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(3)]
	  public virtual extern void ClickPictureArea([In] int x, [In] int y);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(4)]
	  public virtual extern void DoubleClickPictureArea([In] int x, [In] int y);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(5)]
	  public virtual extern void ClickControlArea([In] int x, [In] int y);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(6)]
	  public virtual extern void DoubleClickControlArea([In] int x, [In] int y);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(7)]
	  public virtual extern void ContextMenu([In] int x, [In] int y);
	}
}
