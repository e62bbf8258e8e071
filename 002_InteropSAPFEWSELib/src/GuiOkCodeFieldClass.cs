/*
 * Wraps a COM class, named by the GUID on the class, so managed code can work with a
 * GuiOkCodeField object through ISapOkCodeFieldTarget and GuiOkCodeField. No member has a managed
 * body: each extern call is forwarded to the COM object, and each DispId gives the number used
 * when the call is dispatched late-bound.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Interop.SAPFEWSELib
{
	[ComImport, Guid("5DDF545D-3942-42CC-92BC-CBFBD0D5DE41"), ClassInterface(ClassInterfaceType.None)]
	public class GuiOkCodeFieldClass : ISapOkCodeFieldTarget, GuiOkCodeField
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
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32351)]
	  public virtual extern void PressF1();
	}
}
