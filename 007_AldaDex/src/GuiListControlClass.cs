/*
 * Declares a creatable COM class for a list or combo-box control, with bodies supplied by the
 * runtime and calls forwarded to the COM object. It repeats the component operations of the viewer
 * and input-control classes under the same dispatch ids. It adds low-numbered members that work
 * with an int selection id and text. GetSelectionID and SetSelectionID read and write the
 * selection. GetTextFromID maps any id to its text, and GetSelectionText gives the text of the
 * current one. Text members such as SetInputControlText and GetLabelText reuse input-control names
 * under different dispatch ids.
 */
namespace AldaDex
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// The attributes are the same as on the viewer class, listed in another order, which does not
    /// change their meaning.
    /// </summary>
    [ComImport()]
    [Guid("CC75EA97-3DB1-4BDF-9791-89D09B1800A0")]
    [ClassInterface(((short)(0)))]
    [TypeLibType(((short)(2)))]
    public class GuiListControlClass : ISapListControlTarget, GuiListControl
    {
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32024)]
        public virtual extern void SetFocus();
        
        /// <summary>
        /// InnerObject is an optional VARIANT. The result is the bool reported by the COM object.
        /// </summary>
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
        /// Raise is optional and carried as a VARIANT. The found child is a GuiComponent interface.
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
        /// The type is given as an int code here, not the string form used by FindByName.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32034)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiComponent FindByNameEx(
                    [MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        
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
        /// This is one of three selection routes, by function code, text or position descriptor.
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
        /// The selection is identified by an int id, and GetSelectionID returns the same type. A
        /// read id can be passed straight to GetTextFromID.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        public virtual extern void SetSelectionID(int i);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(2)]
        public virtual extern int GetSelectionID();
        
        /// <summary>
        /// This returns the current selection's text directly, without first fetching its id.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(3)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetSelectionText();
        
        /// <summary>
        /// This maps any int id to its display text as a BSTR, not only the selected one.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(4)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetTextFromID(int idVal);
        
        /// <summary>
        /// This has the same signature as the input-control member but uses dispatch id 5 instead
        /// of 1. It still returns a bool status.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(5)]
        public virtual extern bool SetInputControlText([MarshalAs(UnmanagedType.BStr)] string __MIDL__ISapListControlTarget0000);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(6)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetInputControlText();
        
        /// <summary>
        /// Unlike SetInputControlText, this returns nothing, so the caller gets no status back.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(7)]
        public virtual extern void SetComboboxText([MarshalAs(UnmanagedType.BStr)] string Text);
        
        /// <summary>
        /// Dispatch id 9 here corresponds to id 4 for the same-named member of the input-control
        /// class.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(9)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetLabelText();
    }
}
