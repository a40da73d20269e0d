/*
 * Exposes the build version under releaseVersion; the only constructor needs a BuildSettings, and
 * a null one throws when the version is copied.
 */
using FoxCentral.Infrastructure.Settings;

using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class VersionInfoViewModel
    {
        [JsonProperty("releaseVersion")]
        public string ReleaseVersion { get; set; }

        public VersionInfoViewModel(BuildSettings buildSettings)
        {
            ReleaseVersion = buildSettings.BuildVersion;
        }
    }
}
