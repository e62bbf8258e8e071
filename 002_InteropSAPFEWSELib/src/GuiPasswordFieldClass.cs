/*
 * Exposes a GuiPasswordField COM object through ISapPasswordField and GuiPasswordField; every
 * member is extern, so each call crosses into the COM object.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Interop.SAPFEWSELib
{
	[ComImport, Guid("68474480-AC3D-47DC-BAD5-E0C8079E423E"), ClassInterface(ClassInterfaceType.None)]
	public class GuiPasswordFieldClass : ISapPasswordField, GuiPasswordField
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
	}
}
