/*
 * Reconciles database differences tied to the botflow name upgrade.
 */
namespace FoxCentral.Web.Helpers;

public interface IBotflowNameUpgradeHelper
{
    Task ResolveDBDifferencesForBotflowNameUpgrade();
}
