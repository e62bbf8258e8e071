namespace Interop.SAPFEWSELib {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// This interface is the narrowest target and has no search or context-menu selection members.
    /// Callers holding a status pane can only focus it, visualize it, dump its state or show its
    /// menu. Any search has to go through a container interface such as the status bar target.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("CB077A56-8DD1-414D-A948-72E5BB5BCEDB")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComImport()]
    public interface ISapStatusPaneTarget {
        
        // Set the focus on a component.
        [DispId(32024)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SetFocus();
        
        /// <summary>
        /// This method is bound through the shared DispId 32039. The optional InnerObject goes
        /// across as a VARIANT, and the signed byte result is passed back as is.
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
    }
}
