namespace MireNix.ServiceManager.Helpers;

/// <summary>
/// Helper service that can be used to update shortcut files.
/// </summary>
public interface IShortcutFileHelper
{
    /// <summary>
    /// Updates a provided file path to the new file path.
    /// </summary>
    /// <param name="filePath">the shortcut file to be updated.</param>
    /// <param name="newUrl">new URL that shortcut should point to.</param>
    void UpdateShortcutFileUrl(string filePath, string newUrl);
}
