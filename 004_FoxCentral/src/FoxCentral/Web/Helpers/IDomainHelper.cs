/*
 * Checks domain membership and splits domain-qualified usernames.
 */
namespace FoxCentral.Web.Helpers;

public interface IDomainHelper
{
    bool IsMachineOnDomain();
    string TryGetDomainName();
    bool TryGetUserAndDomain(string fullUsername, out string user, out string domain);
}
