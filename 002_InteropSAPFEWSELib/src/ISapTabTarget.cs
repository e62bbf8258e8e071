/*
 * Declares the late-bound COM interface for a tab element in the scripting object model. Its
 * members fall into three groups: common element calls (focus, highlight, state dump, context
 * menu), lookups that return a single GuiComponent or a GuiComponentCollection by id or by name
 * plus type, and two tab-specific actions, selecting the tab and scrolling the tab strip left.
 * Every call goes through IDispatch, so each member is matched to the native method by its DispId.
 */
namespace Interop.SAPFEWSELib {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// ComImport means the runtime builds no implementation and only wraps COM objects that answer
    /// to this GUID, so the GUID must not change. InterfaceIsIDispatch makes each call an
    /// IDispatch::Invoke on the member's DispId. Because the DispId picks the target, reordering
    /// members is harmless, but editing a DispId silently calls a different native method.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("43D61F6A-338A-4613-BC3C-C795C573266E")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComImport()]
    public interface ISapTabTarget {
        
        // Set the focus on a component.
        [DispId(32024)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SetFocus();
        
        /// <summary>
        /// InnerObject is marshalled as a VARIANT and marked Optional, so callers may omit it. The
        /// native side receives On as the switch and returns an sbyte, passed back unchanged.
        /// </summary>
        [DispId(32039)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        sbyte Visualize(bool On, 
                        [Optional()] [MarshalAs(UnmanagedType.Struct)] 
                        object InnerObject);
        
        // Produces a text to dump about all "interesting" elements that belong to the container.
        [DispId(31194)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        
        // Show the context menu of this component.
        [DispId(32068)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ShowContextMenu();
        
        // Finds any component in this container by ID.
        [DispId(32029)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindById([MarshalAs(UnmanagedType.BStr)] string Id, 
                              [Optional()] [MarshalAs(UnmanagedType.Struct)] 
                              object Raise);
        
        // Search for a element.
        [DispId(32026)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByName([MarshalAs(UnmanagedType.BStr)] string Name, 
                                [MarshalAs(UnmanagedType.BStr)] string Type);
        
        // Search for a element.
        [DispId(32034)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        
        // Search for a element.
        [DispId(32035)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByName([MarshalAs(UnmanagedType.BStr)] string Name, 
                                             [MarshalAs(UnmanagedType.BStr)] string Type);
        
        // Search for a element.
        [DispId(32036)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        
        // Selects the tab.
        [DispId(32700)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Select();
        
        // Scrolls the tab strip to the left.
        [DispId(32701)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ScrollToLeft();
    }
}
