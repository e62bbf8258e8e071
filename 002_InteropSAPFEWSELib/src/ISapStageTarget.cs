namespace Interop.SAPFEWSELib {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// This interface is a dispatch-only COM target for a stage. It repeats the shared member set
    /// with the same DispIds and adds three stage members at DispIds 1 to 3. Those small IDs belong
    /// to this interface alone and must not be renumbered to avoid the shared range.
    /// </summary>
    [System.Runtime.InteropServices.GuidAttribute("481BD4B0-E8CB-47D7-88BF-F37ADE2BE342")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [ComImport()]
    public interface ISapStageTarget {
        
        // Set the focus on a element.
        [DispId(32024)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SetFocus();
        
        /// <summary>
        /// This method uses DispId 32039, which is shared with the other target interfaces.
        /// InnerObject is marshalled as a VARIANT and may be omitted. With PreserveSig the returned
        /// signed byte reaches the caller unchanged, and nothing converts it to bool.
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
        
        // Show the context menu of this element.
        [DispId(32068)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ShowContextMenu();
        
        // Finds any element in this stage by id.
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
        
        // Selects a context menu item via function code.
        [DispId(34100)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SelectContextMenuItem([MarshalAs(UnmanagedType.BStr)] string FunctionCode);
        
        // Selects a context menu item via text.
        [DispId(34101)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SelectContextMenuItemByText([MarshalAs(UnmanagedType.BStr)] string Text);
        
        // Selects a context menu item via position description.
        [DispId(34102)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SelectContextMenuItemByPosition([MarshalAs(UnmanagedType.BStr)] string PositionDesc);
        
        // Executes a double-click on this stage.
        [DispId(1)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DoubleClick([MarshalAs(UnmanagedType.BStr)] string strId);
        
        // Invokes the context menu of this stage.
        [DispId(2)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ContextMenu([MarshalAs(UnmanagedType.BStr)] string strId);
        
        // Selects the specified items in the list of this stage.
        [DispId(3)]
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SelectItems([MarshalAs(UnmanagedType.BStr)] string strItems);
    }
}
