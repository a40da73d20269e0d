using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Services;

/// <summary>
/// Applies licence limits: bot and bot-flow counts, trial expiry, and edition checks.
/// </summary>
public interface ILicenseRulesService
{
    /// <summary>
    /// Returns if is permitted to publish a new bot flow
    /// </summary>
    /// <param name="publishedBotFlows">Published bot flows</param>
    bool GetCurrentBotflowPublishPermissions(int publishedBotFlows);

    /// <summary>
    /// Gets the string value for the license count. Includes information about trial period
    /// </summary>
    string GetLicenseCount();

    /// <summary>
    /// Checks if trial has expired
    /// </summary>
    bool IsTrialExpired();

    /// <summary>
    /// Evaluates license values agains current values
    /// </summary>
    bool IsLicenseValid();

    /// <summary>
    /// Async, unlike GetCurrentBotPermissions, which is given the bot count by the caller.
    /// </summary>
    Task<bool> IsAllowedToAddBot();

    /// <summary>
    /// Returns if is permitted to connect a new bot
    /// </summary>
    /// <param name="currentBotCount">connected bots</param>
    bool GetCurrentBotPermissions(int currentBotCount);

    /// <summary>
    /// Edition checks; IsEnterpriseFeatureAllowed is kept separate from IsEnterpriseEdition, so a
    /// feature check does not have to be an edition check.
    /// </summary>
    bool IsBotEdition();
    (string Entitlement, string Value) GetLicenseEntitlement();
    bool IsStandardEdition();
    bool IsEnterpriseEdition();
    bool IsEnterpriseFeatureAllowed();
}
