namespace Interop.SAPFEWSELib {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// This interface is a dispatch-only target for the status bar. It carries the shared search
    /// members and adds three click members at DispIds 32750 to 32752. It has no context-menu item
    /// selection, unlike the splitter, stage and tab targets.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("B2349699-5ACB-4E07-BDC3-C39F2FF9E0BA")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComImport()]
    public interface ISapStatusbarTarget {
        
        // Set the focus on a component.
        [DispId(32024)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SetFocus();
        
        /// <summary>
        /// This method is called through the shared DispId 32039. The optional VARIANT argument may
        /// be omitted, and the signed byte result is returned unchanged.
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
        
        // Finds any component in this container by id.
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
        
        // Double click on the status bar pane.
        [DispId(32750)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DoubleClick();
        
        // Executes a single click on the service request of the status bar.
        [DispId(32751)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ServiceRequestClick();
        
        // Executes a single click on the create support message of the status bar.
        [DispId(32752)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void CreateSupportMessageClick();
    }
}
