// Stand-in for IWshRuntimeLibrary.WshShell (the Windows shell object that opens .lnk shortcuts).
// No binary shell links here: a shortcut file holds its properties as "Name=value" lines.
namespace IWshRuntimeLibrary
{
    public class WshShell
    {
        public object CreateShortcut(string pathLink)
        {
            return new WshShortcut(pathLink);
        }
    }
}
