// Stand-in for the outside GUI program's scripting type library, which is not to be had here
// (there is no COM on this machine). It declares only the types that 007_AldaDex names and the
// repo does not hold, with no members: nothing in the repo calls through them.
namespace AldaDex
{
    using System.Runtime.InteropServices;

    [ComImport, Guid("7A6E0A31-6D2E-4B57-9C3C-1B0B6B6E0001"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface GuiCollection { }

    [ComImport, Guid("7A6E0A31-6D2E-4B57-9C3C-1B0B6B6E0002"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface GuiComponent { }

    [ComImport, Guid("7A6E0A31-6D2E-4B57-9C3C-1B0B6B6E0003"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface GuiComponentCollection { }

    [ComImport, Guid("7A6E0A31-6D2E-4B57-9C3C-1B0B6B6E0004"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ISapLabelTarget { }

    [ComImport, Guid("7A6E0A31-6D2E-4B57-9C3C-1B0B6B6E0005"), CoClass(typeof(GuiHTMLViewerClass))]
    public interface GuiHTMLViewer : ISapHTMLViewer { }

    [ComImport, Guid("7A6E0A31-6D2E-4B57-9C3C-1B0B6B6E0006"), CoClass(typeof(GuiInputControlClass))]
    public interface GuiInputControl : ISapInputControlTarget { }

    [ComImport, Guid("7A6E0A31-6D2E-4B57-9C3C-1B0B6B6E0007"), CoClass(typeof(GuiLabelClass))]
    public interface GuiLabel : ISapLabelTarget { }

    [ComImport, Guid("7A6E0A31-6D2E-4B57-9C3C-1B0B6B6E0008"), CoClass(typeof(GuiListControlClass))]
    public interface GuiListControl : ISapListControlTarget { }
}
