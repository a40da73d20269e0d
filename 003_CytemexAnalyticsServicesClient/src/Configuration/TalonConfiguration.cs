/*
 * Holds the SDK and client settings groups. Both start as new instances, and [Required] lets
 * DataAnnotations validation reject either one if it is set to null.
 */
using System.ComponentModel.DataAnnotations;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Client.Configuration
{
    public class TalonConfiguration : ITalonConfiguration
    {
        [Required]
        public SdkSettings SdkSettings { get; set; } = new SdkSettings();
        [Required]
        public ClientSettings ClientSettings { get; set; } = new ClientSettings();
    }
}
