/*
 * Declares a COM class for a label with a narrower surface than the other classes here. It offers
 * focus, highlighting, state dumps and a context menu, plus two string property readers, but no
 * child lookup or context-menu item selection.
 */
namespace AldaDex
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// No TypeLibType attribute is applied here. The Guid and ClassInterface None still let code
    /// create it with new and reach members through its interfaces.
    /// </summary>
    [ComImport()]
    [Guid("C7DBBABB-A48D-4EBD-9BB4-05A3391A6C3B")]
    [ClassInterface(((short)(0)))]
    public class GuiLabelClass : ISapLabelTarget, GuiLabel
    {
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32024)]
        public virtual extern void SetFocus();
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32039)]
        public virtual extern bool Visualize(
                    bool On, 
                    [Optional()]
                    [MarshalAs(UnmanagedType.Struct)]
                    object InnerObject);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(31194)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32068)]
        public virtual extern void ShowContextMenu();
        
        /// <summary>
        /// The property name goes in and the value comes back as a BSTR. This and
        /// GetListPropertyNonRec share that shape and differ only in name and dispatch id (32103
        /// versus 32104).
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32103)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetListProperty([MarshalAs(UnmanagedType.BStr)] string Property);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32104)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetListPropertyNonRec([MarshalAs(UnmanagedType.BStr)] string Property);
    }
}
