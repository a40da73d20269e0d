/*
 * Declares five dispatch-only COM interfaces that let managed code call methods on COM objects
 * obtained elsewhere. A caller casts such an object to one of these types, and the runtime then
 * sends each call through IDispatch using the member's DispId. Along the way it converts strings
 * to BSTR, optional arguments to VARIANT and returned pointers to the named wrapper types. All
 * five share four members with identical DispIds: SetFocus, Visualize, DumpState and
 * ShowContextMenu. Four of them add a family of lookup methods, and some add members of their own.
 * No state is kept on the managed side.
 */
namespace AldaDex
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// With ComImport and InterfaceIsIDispatch there is no vtable layout to match; only the GUID
    /// and the DispIds must agree with the COM object. Members may be reordered freely, but
    /// changing a DispId sends the call to a different member or makes it fail.
    /// </summary>
    [Guid("16DB6F05-FD3C-4CB5-AF25-9CA639F01A58"), TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComImport]
    public interface ISapSplitterContainerTarget
    {
        /// <summary>
        /// SetFocus, Visualize, DumpState and ShowContextMenu carry the same DispIds in every
        /// interface here, so code written against one of them uses the same ids on the others.
        /// </summary>
        [DispId(0x7d18)]
        void SetFocus();
        /// <summary>
        /// Optional plus UnmanagedType.Struct sends InnerObject as a VARIANT. When a C# caller
        /// omits it, Type.Missing is passed, which the COM side sees as a missing parameter rather
        /// than as null.
        /// </summary>
        [DispId(0x7d27)]
        bool Visualize(bool On, [Optional, MarshalAs(UnmanagedType.Struct)] object InnerObject);
        /// <summary>
        /// InnerObject goes out as a BSTR, and the returned interface pointer is wrapped as
        /// GuiCollection.
        /// </summary>
        [DispId(0x79da)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        [DispId(0x7d44)]
        void ShowContextMenu();
        /// <summary>
        /// Raise is another optional VARIANT, so FindById can be called with the id alone.
        /// </summary>
        [DispId(0x7d1d)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindById([MarshalAs(UnmanagedType.BStr)] string Id, [Optional, MarshalAs(UnmanagedType.Struct)] object Raise);
        [DispId(0x7d1a)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);
        /// <summary>
        /// The Ex variants take Type as an int instead of a BSTR and have their own DispIds. Both
        /// forms are kept because each maps to a separate dispatch member.
        /// </summary>
        [DispId(0x7d22)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        /// <summary>
        /// FindAllByName and FindAllByNameEx take the same arguments as FindByName and FindByNameEx
        /// but return a GuiComponentCollection instead of a single GuiComponent.
        /// </summary>
        [DispId(0x7d23)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);
        [DispId(0x7d24)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        /// <summary>
        /// The three context-menu selectors take a function code, a text or a position description,
        /// each as a BSTR, and use the consecutive DispIds 0x8534 to 0x8536.
        /// </summary>
        [DispId(0x8534)]
        void SelectContextMenuItem([MarshalAs(UnmanagedType.BStr)] string FunctionCode);
        [DispId(0x8535)]
        void SelectContextMenuItemByText([MarshalAs(UnmanagedType.BStr)] string Text);
        [DispId(0x8536)]
        void SelectContextMenuItemByPosition([MarshalAs(UnmanagedType.BStr)] string PositionDesc);
    }

    /// <summary>
    /// Repeats every member of ISapSplitterContainerTarget with the same DispIds and appends three
    /// members numbered 1 to 3. These interfaces declare no base interface, so each must list its
    /// whole dispatch surface itself.
    /// </summary>
    [Guid("481BD4B0-E8CB-47D7-88BF-F37ADE2BE342"), TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComImport]
    public interface ISapStageTarget
    {
        [DispId(0x7d18)]
        void SetFocus();
        [DispId(0x7d27)]
        bool Visualize(bool On, [Optional, MarshalAs(UnmanagedType.Struct)] object InnerObject);
        [DispId(0x79da)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        [DispId(0x7d44)]
        void ShowContextMenu();
        [DispId(0x7d1d)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindById([MarshalAs(UnmanagedType.BStr)] string Id, [Optional, MarshalAs(UnmanagedType.Struct)] object Raise);
        [DispId(0x7d1a)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);
        [DispId(0x7d22)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        [DispId(0x7d23)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);
        [DispId(0x7d24)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        [DispId(0x8534)]
        void SelectContextMenuItem([MarshalAs(UnmanagedType.BStr)] string FunctionCode);
        [DispId(0x8535)]
        void SelectContextMenuItemByText([MarshalAs(UnmanagedType.BStr)] string Text);
        [DispId(0x8536)]
        void SelectContextMenuItemByPosition([MarshalAs(UnmanagedType.BStr)] string PositionDesc);
        /// <summary>
        /// This DoubleClick takes a string id and uses DispId 1. Despite the shared name, it is a
        /// different dispatch member from the parameterless DoubleClick on ISapStatusbarTarget.
        /// </summary>
        [DispId(1)]
        void DoubleClick([MarshalAs(UnmanagedType.BStr)] string strId);
        [DispId(2)]
        void ContextMenu([MarshalAs(UnmanagedType.BStr)] string strId);
        /// <summary>
        /// All items are passed in one BSTR, and the string is neither parsed nor checked on the
        /// managed side.
        /// </summary>
        [DispId(3)]
        void SelectItems([MarshalAs(UnmanagedType.BStr)] string strItems);
    }

    /// <summary>
    /// Exposes only the four shared members and no lookup methods, so child components cannot be
    /// searched for through this interface.
    /// </summary>
    [Guid("CB077A56-8DD1-414D-A948-72E5BB5BCEDB"), TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComImport]
    public interface ISapStatusPaneTarget
    {
        [DispId(0x7d18)]
        void SetFocus();
        [DispId(0x7d27)]
        bool Visualize(bool On, [Optional, MarshalAs(UnmanagedType.Struct)] object InnerObject);
        [DispId(0x79da)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        [DispId(0x7d44)]
        void ShowContextMenu();
    }

    /// <summary>
    /// Has the shared members and the lookup family but none of the context-menu item selectors
    /// found on the splitter and stage interfaces.
    /// </summary>
    [Guid("B2349699-5ACB-4E07-BDC3-C39F2FF9E0BA"), TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComImport]
    public interface ISapStatusbarTarget
    {
        [DispId(0x7d18)]
        void SetFocus();
        [DispId(0x7d27)]
        bool Visualize(bool On, [Optional, MarshalAs(UnmanagedType.Struct)] object InnerObject);
        [DispId(0x79da)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        [DispId(0x7d44)]
        void ShowContextMenu();
        [DispId(0x7d1d)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindById([MarshalAs(UnmanagedType.BStr)] string Id, [Optional, MarshalAs(UnmanagedType.Struct)] object Raise);
        [DispId(0x7d1a)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);
        [DispId(0x7d22)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        [DispId(0x7d23)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);
        [DispId(0x7d24)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        /// <summary>
        /// Takes no arguments and has its own DispId 0x7fee, so it cannot stand in for the
        /// string-taking DoubleClick of ISapStageTarget.
        /// </summary>
        [DispId(0x7fee)]
        void DoubleClick();
    }

    /// <summary>
    /// Has the shared and lookup members and adds Select and ScrollToLeft, both without arguments
    /// or results.
    /// </summary>
    [Guid("43D61F6A-338A-4613-BC3C-C795C573266E"), TypeLibType(TypeLibTypeFlags.FDispatchable), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), ComImport]
    public interface ISapTabTarget
    {
        [DispId(0x7d18)]
        void SetFocus();
        [DispId(0x7d27)]
        bool Visualize(bool On, [Optional, MarshalAs(UnmanagedType.Struct)] object InnerObject);
        [DispId(0x79da)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiCollection DumpState([MarshalAs(UnmanagedType.BStr)] string InnerObject);
        [DispId(0x7d44)]
        void ShowContextMenu();
        [DispId(0x7d1d)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindById([MarshalAs(UnmanagedType.BStr)] string Id, [Optional, MarshalAs(UnmanagedType.Struct)] object Raise);
        [DispId(0x7d1a)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);
        [DispId(0x7d22)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponent FindByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        [DispId(0x7d23)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByName([MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr)] string Type);
        [DispId(0x7d24)]
        [return: MarshalAs(UnmanagedType.Interface)]
        GuiComponentCollection FindAllByNameEx([MarshalAs(UnmanagedType.BStr)] string Name, int Type);
        /// <summary>
        /// Select and ScrollToLeft use the adjacent DispIds 0x7fbc and 0x7fbd, which must stay as
        /// declared for the calls to reach these members.
        /// </summary>
        [DispId(0x7fbc)]
        void Select();
        [DispId(0x7fbd)]
        void ScrollToLeft();
    }
}
