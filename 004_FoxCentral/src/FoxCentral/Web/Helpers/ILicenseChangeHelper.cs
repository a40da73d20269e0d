/*
 * Detects license edition changes and handles each move between the Enterprise, Standard and Bot
 * editions.
 */
namespace FoxCentral.Web.Helpers;

public interface ILicenseChangeHelper
{
    Task HandleEnterpriseToBotEdition();
    Task HandleEnterpriseToStandardEdition();
    Task HandleStandardToBotEdition();
    Task DetectAndHandleLicenseChange();
    Task UpdateLicenseEdition();
}
