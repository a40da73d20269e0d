using IWshRuntimeLibrary;
using Microsoft.Extensions.Logging;

namespace MireNix.ServiceManager.Helpers;

public partial class ShortcutFileHelper
{
    /// <summary>
    /// Points an .lnk shortcut at the new URL through the shell's shortcut object. It runs on its own
    /// thread, so a failure is logged here rather than reaching the step.
    /// </summary>
    private void UpdateLnkAction(string filePath, string newUrl)
    {
        try
        {
            var shell = new WshShell();
            var shortcut = (IWshShortcut)shell.CreateShortcut(filePath);
            shortcut.TargetPath = newUrl;
            shortcut.Save();
        }
        catch (Exception e)
        {
            logger.LogError("Error updating shortcut " + filePath + ": " + e.Message);
        }
    }
}
