/*
 * Tells whether a bot version string meets the minimum required version.
 */
namespace FoxCentral.Web.Helpers;

public interface IBotVersionHelper
{
    bool DoesBotVersionMeetMinimumVersionRequirement(string botVersion);
}
