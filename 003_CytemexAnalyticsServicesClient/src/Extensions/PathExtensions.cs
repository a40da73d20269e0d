/*
 * Builds a path for a new file with a random, collision-resistant name inside a given folder and
 * with a chosen extension.
 */
using System.IO;
using Cytemex.Analytics.Services.Client.Validators;

namespace Cytemex.Analytics.Services.Client.Extensions
{
    public static class PathExtensions
    {
        public static string GetRandomFileLocation(this string folderPath, string extension)
        {
            Guard.ArgumentNotNullOrWhiteSpace(nameof(folderPath), folderPath);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(extension), extension);

            if (folderPath == null)
            {
                folderPath = string.Empty;
            }

            if (extension == null)
            {
                extension = string.Empty;
            }

            var fileName = Path.GetRandomFileName();
            // Putting a GUID in front of the random name makes the name unique even if two calls
            // get the same random file name.
            var modified = $"{System.Guid.NewGuid().ToString("N")}_{fileName}";
            // ChangeExtension replaces the extension that GetRandomFileName puts on its result, so
            // folder "C:\data" and extension "json" give "C:\data\<32 hex digits>_<random
            // name>.json".
            var newName = Path.ChangeExtension(modified, extension);
            var newPath = Path.Combine(folderPath, newName);

            return newPath;
        }
    }
}
