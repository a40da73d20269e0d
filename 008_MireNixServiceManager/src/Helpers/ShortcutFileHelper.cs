/*
 * Points an existing Windows shortcut at a new URL, choosing the edit by file extension: .url
 * files are edited as text, and .lnk files are handled by UpdateLnkAction on a separate
 * single-threaded-apartment thread. A missing file only logs a warning.
 */
using Microsoft.Extensions.Logging;
using System.Runtime.Versioning;

namespace MireNix.ServiceManager.Helpers;

public partial class ShortcutFileHelper : IShortcutFileHelper
{
    private const string ShortcutUrlElement = "URL=";
    private readonly ILogger<ShortcutFileHelper> logger;


    public ShortcutFileHelper(ILoggerFactory loggerFactory)
    {
        logger = loggerFactory.CreateLogger<ShortcutFileHelper>();
    }

    [SupportedOSPlatform("windows")]
    public void UpdateShortcutFileUrl(string filePath, string newUrl)
    {
        if (!File.Exists(filePath))
        {
            logger.LogWarning("No shortcut found to update during service restart at path " + filePath);
            return;
        }

        // The extension check ignores case; a file ending in neither .url nor .lnk is left
        // untouched and nothing is logged.
        if (filePath.ToLowerInvariant().EndsWith(".url"))
        {
            UpdateUrlFile(filePath, newUrl);
        }
        else if (filePath.ToLowerInvariant().EndsWith(".lnk"))
        {
            UpdateLnkFile(filePath, newUrl);
        }
    }

    private void UpdateUrlFile(string filePath, string newUrl)
    {
        var fileContents = File.ReadAllText(filePath);
        var lines = fileContents.Split(new[] { "\r\n", "\r", "\n" }, StringSplitOptions.None);

        // The first line starting with URL= is found, then every occurrence of that whole line in
        // the text is replaced with URL= plus the new URL; the line endings around it stay as they
        // were.
        var currentUrlLine = lines.FirstOrDefault(x => x.StartsWith(ShortcutUrlElement));
        var newContent = fileContents.Replace(currentUrlLine!, ShortcutUrlElement + newUrl);

        File.WriteAllText(filePath, newContent);
    }

    [SupportedOSPlatform("windows")]
    private void UpdateLnkFile(string filePath, string newUrl)
    {
        // The thread is started and not joined, so this method returns before the .lnk edit has
        // finished.
        var thread = new Thread(() => UpdateLnkAction(filePath, newUrl));
        if (OperatingSystem.IsWindows()) thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
    }

}
