/*
 * Declares lookup of the event data folder path; by default the folder is created if absent.
 */
namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IEventDataLocationProvider
    {
        string GetFolderLocation(bool createIfNotExists = true);
    }
}
