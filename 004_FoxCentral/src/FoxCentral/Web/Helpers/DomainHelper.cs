using System.DirectoryServices.ActiveDirectory;
using System.Runtime.Versioning;

namespace FoxCentral.Web.Helpers
{
    public class DomainHelper : IDomainHelper
    {
        [SupportedOSPlatform("windows")]
        public bool IsMachineOnDomain()
        {
            try
            {
                System.DirectoryServices.ActiveDirectory.Domain domain = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain();
                return true;
            }
            catch (ActiveDirectoryObjectNotFoundException)
            {
                return false;
            }
        }

        [SupportedOSPlatform("windows")]
        public string TryGetDomainName()
        {
            try
            {
                System.DirectoryServices.ActiveDirectory.Domain dom = System.DirectoryServices.ActiveDirectory.Domain.GetComputerDomain();
                // The empty string returned below means "no domain", which callers can tell apart
                // from a real name.
                return dom.Name;
            }
            catch (ActiveDirectoryObjectNotFoundException)
            {
                return "";
            }
        }

        public bool TryGetUserAndDomain(string fullUsername, out string user, out string domain)
        {
            try
            {
                // Example: "CORP\svc" gives domain CORP and user svc. Text without a backslash, or
                // a null name, throws and lands in the catch. Anything after a second backslash is
                // dropped.
                var arr = fullUsername.Split("\\");
                domain = arr[0];
                user = arr[1];

                if(string.IsNullOrWhiteSpace(domain) || string.IsNullOrWhiteSpace(user))
                {
                    domain = user = string.Empty;
                }
            }
            catch
            {
                domain = user = string.Empty;
            }

            return !string.IsNullOrWhiteSpace(domain) && !string.IsNullOrWhiteSpace(user);
        }
    }
}
