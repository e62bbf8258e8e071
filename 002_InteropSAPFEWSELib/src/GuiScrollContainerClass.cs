/*
 * Wraps a COM class for a GuiScrollContainer, reached through ISapScrollContainerTarget and
 * GuiScrollContainer, and declares the GuiScrollbarType enumeration beside it. The class offers
 * the shared focus, highlight, state and context menu calls plus lookups of child components by id
 * or name, and none of them has a managed body. The enum is a plain int-backed list of three
 * values that carries its own GUID.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace Interop.SAPFEWSELib
{
	[ComImport, Guid("52BDF81C-A7AD-4BE9-883A-3F985A23448E"), ClassInterface(ClassInterfaceType.None)]
	public class GuiScrollContainerClass : ISapScrollContainerTarget, GuiScrollContainer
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
	  /// Unlike the picture and chart wrappers, this container has the lookups but no context menu
	  /// item selection.
	  /// </summary>
	  [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall), DispId(32029)]
	  [return: MarshalAs(UnmanagedType.Interface)]
	  public virtual extern GuiComponent FindById([In, MarshalAs(UnmanagedType.BStr)] string Id, [Optional, MarshalAs(UnmanagedType.Struct), In] object Raise);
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
	}
	/// <summary>
	/// The GUID attribute gives the enum a fixed identity on the COM side.
	/// </summary>
	[Guid("03E10CB7-E03F-4E79-8E40-E25643F4B726")]
	public enum GuiScrollbarType
	{
		/// <summary>
		/// Zero is the unknown case, so a default-initialized GuiScrollbarType field reads as
		/// unknown rather than as a direction.
		/// </summary>
		GuiScrollbarTypeUnknown   = 0,
		/// <summary>
		/// Vertical is 1 and Horizontal is 2; keep these numbers, since they are the values
		/// exchanged with the COM object.
		/// </summary>
		GuiScrollbarTypeVertical  = 1,
		GuiScrollbarTypeHorizontal= 2
	}

}
