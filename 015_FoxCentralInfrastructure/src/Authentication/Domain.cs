/*
 * Looks up the name of the Active Directory domain the machine is joined to, on Windows only. The
 * two directory lookup failures are turned into a ComputerDomainResolutionException carrying a
 * connectivity message and the original exception.
 */
using FoxCentral.Infrastructure.Exceptions;
using System.Runtime.Versioning;

namespace FoxCentral.Infrastructure.Authentication;

public class Domain : IDomain
{
    private const string ADConnectivityMessage =
        "Unable to determine the server's domain. Please check network connectivity to the domain.";

    [SupportedOSPlatform("windows")]
    public string GetComputerDomain()
    {
        // Other exception types from the lookup are not caught and reach the caller unchanged.
        try
        {
            return System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain().Name;
        }
        catch (System.DirectoryServices.ActiveDirectory.ActiveDirectoryServerDownException adsde)
        {
            throw new ComputerDomainResolutionException(ADConnectivityMessage, adsde);
        }
        catch (System.DirectoryServices.ActiveDirectory.ActiveDirectoryObjectNotFoundException adone)
        {
            throw new ComputerDomainResolutionException(ADConnectivityMessage, adone);
        }
    }
}
