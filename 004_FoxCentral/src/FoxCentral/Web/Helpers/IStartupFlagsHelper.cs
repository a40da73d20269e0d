/*
 * Applies the updates requested by the stored startup flags.
 */
namespace FoxCentral.Web.Helpers;

public interface IStartupFlagsHelper
{
    Task HandleUpdatesFromStartupFlags();
}
