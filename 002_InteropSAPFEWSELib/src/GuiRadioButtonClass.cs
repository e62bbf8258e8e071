/*
 * Wraps the COM class for a GuiRadioButton, exposing it through ISapRadioButtonTarget and
 * GuiRadioButton. It carries the four members shared with the other wrappers here plus Select, and
 * like them it has no managed bodies: each extern call is forwarded to the COM object.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Interop.SAPFEWSELib
{
	[ComImport, Guid("2D816E1F-23AD-4A6D-B038-8B10E784C685"), ClassInterface(ClassInterfaceType.None)]
	public class GuiRadioButtonClass : ISapRadioButtonTarget, GuiRadioButton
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
	  /// Select takes no arguments and returns nothing; its DispId 32501 appears on no other class
	  /// shown here.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32501)]
	  public virtual extern void Select();
	}
}
