/*
 * Reconciles database differences tied to the Razor upgrade.
 */
namespace FoxCentral.Web.Helpers;

public interface IRazorUpgradeHelper
{
    Task ResolveDBDifferencesForRazorUpgrade();
}
