/*
 * Wraps a COM class marked creatable in its type library, exposing a GuiSapChart object through
 * ISapChartTarget and GuiSapChart. It shares the focus, highlight, state dump and context menu
 * calls of the other wrappers, plus the id and name lookups and the three context menu selection
 * calls, and has no member that GuiPictureClass lacks. All calls are extern and go straight to the
 * COM object.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Interop.SAPFEWSELib
{
	[ComImport, Guid("A40A517F-1520-4106-9815-C8828905F6B3"), TypeLibType(TypeLibTypeFlags.FCanCreate), ClassInterface(ClassInterfaceType.None)]
	public class GuiSapChartClass : ISapChartTarget, GuiSapChart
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
	  /// The DispIds of the lookups match those in GuiPictureClass one for one, so late-bound
	  /// callers can use the same numbers on either object.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32029)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponent FindById([In, MarshalAs(UnmanagedType.BStr)] string Id, [Optional, MarshalAs(UnmanagedType.Struct), In] object Raise);
	  /// <summary>
	  /// Name lookup comes in a string-typed form and an int-typed form; the Ex variants take the
	  /// type as an int.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32026)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponent FindByName([In, MarshalAs(UnmanagedType.BStr)] string Name, [In, MarshalAs(UnmanagedType.BStr)] string Type);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32034)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponent FindByNameEx([In, MarshalAs(UnmanagedType.BStr)] string Name, [In] int Type);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32035)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponentCollection FindAllByName([In, MarshalAs(UnmanagedType.BStr)] string Name, [In, MarshalAs(UnmanagedType.BStr)] string Type);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32036)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponentCollection FindAllByNameEx([In, MarshalAs(UnmanagedType.BStr)] string Name, [In] int Type);
	  /// <summary>
	  /// Each context menu call passes its single argument as a BSTR and returns nothing; the COM
	  /// object decides how an unknown code, text or position is handled.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(34100)]
	  public virtual extern void SelectContextMenuItem([In, MarshalAs(UnmanagedType.BStr)] string FunctionCode);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(34101)]
	  public virtual extern void SelectContextMenuItemByText([In, MarshalAs(UnmanagedType.BStr)] string Text);
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(34102)]
	  public virtual extern void SelectContextMenuItemByPosition([In, MarshalAs(UnmanagedType.BStr)] string PositionDesc);
	}
}
