/*
 * Declares a creatable COM class for a text input control, with method bodies supplied by the
 * runtime and calls forwarded to the COM object. It shares the component operations of the other
 * classes here: focus, highlighting, state dumps, child lookup and context-menu selection. It adds
 * members with dispatch ids 1 to 9 that set and read the entered text, submit it, read label and
 * tooltip text, and inspect a history list. The history members follow a count-then-index pattern.
 * GetNumberOfEntries gives the size, and GetHistoryEntryText takes an int position.
 */
namespace AldaDex
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// The attributes mean what they mean on the viewer class: creatable via new, no generated
    /// class interface, members reached through the two implemented interfaces. Only the Guid
    /// differs, identifying this class.
    /// </summary>
    [ComImport()]
    [Guid("31233701-DF39-49F7-A641-16CAB0C9C5F0")]
    [TypeLibType(((short)(2)))]
    [ClassInterface(((short)(0)))]
    public class GuiInputControlClass : ISapInputControlTarget, GuiInputControl
    {
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32024)]
        public virtual extern void SetFocus();
        
        /// <summary>
        /// InnerObject is an optional VARIANT, so it may be omitted. The bool result comes from the
        /// COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32039)]
        public virtual extern bool Visualize(
                    bool On, 
                    [Optional()]
                    [MarshalAs(UnmanagedType.Struct)]
                    object InnerObject);
        
        /// <summary>
        /// InnerObject is a plain BSTR here, not a VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(31194)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(32068)]
        public virtual extern void ShowContextMenu();
        
        /// <summary>
        /// Raise is an optional VARIANT. The match is returned as a GuiComponent interface.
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
        /// This takes the type as an int code, where FindByName takes a type-name string.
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
        /// The item can be selected by function code, text or position descriptor, each passed as a
        /// BSTR.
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
        /// This returns a bool status reported by the COM object. The parameter keeps its generated
        /// name. The same member sits at dispatch id 5 in the list-control class, so late-bound
        /// callers must use the id for the class they hold.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        public virtual extern bool SetInputControlText([MarshalAs(UnmanagedType.BStr)] string __MIDL__ISapInputControlTarget0000);
        
        /// <summary>
        /// The BSTR result is converted to a .NET string by the marshaller.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(2)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetInputControlText();
        
        /// <summary>
        /// Submit takes no input, so text should already be placed with SetInputControlText if it
        /// is to be part of the submission.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(3)]
        public virtual extern void Submit();
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(4)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetLabelText();
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(5)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetButtonTooltip();
        
        /// <summary>
        /// The int count bounds the positions passed to GetHistoryEntryText. The valid index range
        /// is defined by the COM object, not by this declaration.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(6)]
        public virtual extern int GetNumberOfEntries();
        
        /// <summary>
        /// The parameter is the int position into the history. The entry text returns as a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(7)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetHistoryEntryText(int __MIDL__ISapInputControlTarget0001);
        
        /// <summary>
        /// This reports a bool from the COM object. Its name is kept as declared.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(8)]
        public virtual extern bool IsHistoryOpend();
        
        /// <summary>
        /// This returns the chosen history entry as a string, complementing index-based lookup
        /// through GetHistoryEntryText.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(9)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string GetSelectedHistoryItem();
    }
}
