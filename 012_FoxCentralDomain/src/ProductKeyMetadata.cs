/*
 * Carries the license details of a client's product key. Each property is mapped to a camel-case
 * JSON field by a Newtonsoft JsonProperty attribute, so a value is found by that JSON name rather
 * than by the C# name. Counts are plain ints and flags plain bools, so a field missing from the
 * JSON leaves zero or false. The two dates likewise fall back to the default DateTimeOffset.
 * Edition details come both as the nullable EditionId and as the nested Edition object.
 */
using System;
using System.ComponentModel;
using Newtonsoft.Json;

namespace FoxCentral.Domain
{
    public class ProductKeyMetadata
    {
        [JsonProperty("productKeyId")]
        public int ProductKeyId { get; set; }

        [JsonProperty("clientId")]
        public int ClientId { get; set; }

        [JsonProperty("totalLicenses")]
        public int TotalLicenses { get; set; }

        /// <summary>
        /// Botflow has its own total and site-license flag beside the overall TotalLicenses. The
        /// DisplayName sets the label used wherever this count is displayed.
        /// </summary>
        [JsonProperty("botflowTotalLicenses")]
        [DisplayName("Botflow entitlement")]
        public int BotflowTotalLicenses { get; set; }

        [JsonProperty("botflowSiteLicense")]
        public bool BotflowSiteLicense { get; set; }

        [JsonProperty("isValid")]
        public bool IsValid { get; set; }

        [JsonProperty("trial")]
        public bool Trial { get; set; }

        /// <summary>
        /// The total number of trial days given
        /// </summary>
        [JsonProperty("trialDays")]
        public int TrialDays { get; set; }

        [JsonProperty("trialStartDate")]
        public DateTimeOffset TrialStartDate { get; set; }

        [JsonProperty("mustActivateBy")]
        public DateTimeOffset MustActivateBy { get; set; }

        [JsonProperty("lifetimeTrialExtended")]
        public int LifetimeTrialExtended { get; set; }

        [JsonProperty("disabled")]
        public bool Disabled { get; set; }

        /// <summary>
        /// The ID of the current product version's edition, null if not available in metadata
        /// </summary>
        [JsonProperty("editionId")]
        public int? EditionId { get; set; }
        
        [JsonProperty("edition")]
        public EditionMetadata Edition { get; set; }

        /// <summary>
        /// From here, each bot kind (developer, attended, unattended) has three fields: a total, a
        /// site-license flag and a used count.
        /// </summary>
        [JsonProperty("developerBotTotalLic")]
        public int DeveloperBotTotalLic { get; set; }

        [JsonProperty("attendedBotTotalLic")]
        public int AttendedBotTotalLic { get; set; }

        [JsonProperty("unattendedBotTotalLic")]
        public int UnattendedBotTotalLic { get; set; }
        
        [JsonProperty("developerBotSiteLic")]
        public bool DeveloperBotSiteLic { get; set; }

        [JsonProperty("attendedBotSiteLic")]
        public bool AttendedBotSiteLic { get; set; }

        [JsonProperty("unattendedBotSiteLic")]
        public bool UnattendedBotSiteLic { get; set; }
        
        [JsonProperty("developerBotTotalLicUsed")]
        public int DeveloperBotTotalLicUsed { get; set; }

        [JsonProperty("attendedBotTotalLicUsed")]
        public int AttendedBotTotalLicUsed { get; set; }

        [JsonProperty("unattendedBotTotalLicUsed")]
        public int UnattendedBotTotalLicUsed { get; set; }

        /// <summary>
        /// Kept as a free string, so no fixed set of environment types is enforced here.
        /// </summary>
        [JsonProperty("licEnvType")]
        public string LicEnvType { get; set; }
    }
}
