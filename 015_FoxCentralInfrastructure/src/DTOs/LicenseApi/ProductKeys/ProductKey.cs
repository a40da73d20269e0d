/*
 * JSON shape of a product key's licensing state: ownership, overall and botflow license totals,
 * trial settings, edition, and per-role bot totals, site-license flags and used counts.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys;

public class ProductKey
{
    [JsonProperty("productKeyId")]
    public int ProductKeyId { get; set; }

    [JsonProperty("clientId")]
    public int ClientId { get; set; }

    /// <summary>
    /// Integer counts are not nullable, so each one is zero when its field is absent from the JSON.
    /// </summary>
    [JsonProperty("totalLicenses")]
    public int TotalLicenses { get; set; }

    [JsonProperty("botflowSiteLicense ")]
    public bool BotflowSiteLicense { get; set; }

    [JsonProperty("isValid")]
    public bool IsValid { get; set; }

    [JsonProperty("botflowTotalLicenses")]
    public int BotflowTotalLicenses { get; set; }

    [JsonProperty("trial")]
    public bool Trial { get; set; }

    [JsonProperty("trialDays")]
    public int TrialDays { get; set; }

    /// <summary>
    /// TrialStartDate and MustActivateBy are not nullable, so an absent value leaves
    /// default(DateTimeOffset) rather than null.
    /// </summary>
    [JsonProperty("trialStartDate")]
    public DateTimeOffset TrialStartDate { get; set; }

    [JsonProperty("mustActivateBy")]
    public DateTimeOffset MustActivateBy { get; set; }

    /// <summary>
    /// Declared as an integer, not a flag, so it holds a count or amount as sent.
    /// </summary>
    [JsonProperty("lifetimeTrialExtended")]
    public int LifetimeTrialExtended { get; set; }

    [JsonProperty("disabled")]
    public bool Disabled { get; set; }

    /// <summary>
    /// EditionId and Edition are both nullable; when present, Edition holds a nested
    /// EditionInformation object.
    /// </summary>
    [JsonProperty("editionId")]
    public int? EditionId { get; set; }

    [JsonProperty("edition")]
    public EditionInformation? Edition { get; set; }

    /// <summary>
    /// Developer, attended and unattended bots each get a total here, a site-license flag below and
    /// a used count after that, all read independently.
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

    /// <summary>
    /// Used counts sit beside the totals above, and nothing in this class relates one to the other.
    /// </summary>
    [JsonProperty("developerBotTotalLicUsed")]
    public int DeveloperBotTotalLicUsed { get; set; }

    [JsonProperty("attendedBotTotalLicUsed")]
    public int AttendedBotTotalLicUsed { get; set; }

    [JsonProperty("unattendedBotTotalLicUsed")]
    public int UnattendedBotTotalLicUsed { get; set; }

    /// <summary>
    /// Nullable string, left null when licEnvType is absent.
    /// </summary>
    [JsonProperty("licEnvType")]
    public string? LicEnvType { get; set; }
}
