/*
 * Declares a COM class that managed code can create with new to drive an HTML viewer object. Every
 * method body is supplied by the runtime (InternalCall), and each call is forwarded to the COM
 * object through the two implemented interfaces. Most members are component operations repeated in
 * the other classes here: focus, highlighting, state dumps, child lookup and context-menu
 * selection. SapEvent and ContextMenu use a separate low dispatch-id range. Strings cross as BSTRs
 * and optional arguments as VARIANTs.
 */
namespace AldaDex
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// The Guid is the class id the runtime uses to create the COM object on new. ClassInterface 0
    /// (None) means no class interface is generated, so callers reach members through the
    /// implemented interfaces. TypeLibType 2 is the FCanCreate flag.
    /// </summary>
    [ComImport()]
    [Guid("DEB53ADF-D4B4-49CF-ACED-3304012FF27F")]
    [TypeLibType(((short)(2)))]
    [ClassInterface(((short)(0)))]
    public class GuiHTMLViewerClass : ISapHTMLViewer, GuiHTMLViewer
    {
        
        /// <summary>
        /// The dispatch ids in the 31000–34000 range repeat unchanged for the same members in the
        /// input-control and list-control classes, so late-bound calls by these ids line up across
        /// them.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32024)]
        public virtual extern void SetFocus();
        
        /// <summary>
        /// InnerObject is marshalled as a VARIANT and marked optional, so callers may leave it out
        /// or pass any boxed value. The bool result is whatever the COM object reports.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32039)]
        public virtual extern bool Visualize(
                    bool On, 
                    [Optional()]
                    [MarshalAs(UnmanagedType.Struct)]
                    object InnerObject);
        
        /// <summary>
        /// Unlike Visualize, InnerObject is a BSTR here, so it must be a string. The result arrives
        /// as a GuiCollection interface pointer wrapped by the runtime.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(31194)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32068)]
        public virtual extern void ShowContextMenu();
        
        /// <summary>
        /// Raise is an optional VARIANT. The match comes back as a GuiComponent interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32029)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiComponent FindById(
                    [MarshalAs(UnmanagedType.BStr)] string Id, 
                    [Optional()]
                    [MarshalAs(UnmanagedType.Struct)]
                    object Raise);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32026)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiComponent FindByName(
                    [MarshalAs(UnmanagedType.BStr)] string Name, 
                    [MarshalAs(UnmanagedType.BStr)] string Type);
        
        /// <summary>
        /// The Ex form takes the component type as an int code instead of the type-name string
        /// FindByName uses.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32034)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiComponent FindByNameEx(
                    [MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        
        /// <summary>
        /// This returns a GuiComponentCollection rather than a single component. The string and
        /// int-code overloads mirror FindByName and FindByNameEx.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32035)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiComponentCollection FindAllByName(
                    [MarshalAs(UnmanagedType.BStr)] string Name, 
                    [MarshalAs(UnmanagedType.BStr)] string Type);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32036)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiComponentCollection FindAllByNameEx(
                    [MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        
        /// <summary>
        /// There are three ways to pick a context-menu item, by function code, visible text or
        /// position descriptor, with consecutive dispatch ids 34100–34102.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(34100)]
        public virtual extern void SelectContextMenuItem([MarshalAs(UnmanagedType.BStr)] string FunctionCode);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(34101)]
        public virtual extern void SelectContextMenuItemByText([MarshalAs(UnmanagedType.BStr)] string Text);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(34102)]
        public virtual extern void SelectContextMenuItemByPosition(
                    [MarshalAs(UnmanagedType.BStr)] string PositionDesc);
        
        /// <summary>
        /// Id 1 belongs to the viewer's own numbering, so it does not clash with id 1 on members of
        /// other classes. All three arguments are BSTRs.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        public virtual extern void SapEvent(
                    [MarshalAs(UnmanagedType.BStr)] string FrameName, 
                    [MarshalAs(UnmanagedType.BStr)] string PostData, 
                    [MarshalAs(UnmanagedType.BStr)] string Url);
        
        /// <summary>
        /// This is distinct from ShowContextMenu (32068): it takes no arguments and uses the
        /// viewer-specific id 3.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(3)]
        public virtual extern void ContextMenu();
    }
}
