/*
 * Looks up a user in Active Directory and returns name, email and account name details, or empty
 * values when the lookup cannot run. The two overloads that take only a username ask the domain
 * helper for a domain, open a domain PrincipalContext for it, and search by identity. The third
 * overload searches a context that the caller supplies. Every lookup failure is turned into empty
 * strings rather than thrown, whether there is no domain, no matching principal or an exception
 * from the directory, so callers must check the result instead of catching.
 */
using System.DirectoryServices.AccountManagement;
using System.Diagnostics.CodeAnalysis;
using FoxCentral.Web.Models.Dtos;
using System.Runtime.Versioning;

namespace FoxCentral.Web.Helpers
{
    /// <summary>
    /// Contains methods to get information from active directory.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class ActiveDirectoryContextHelper : IActiveDirectoryContextHelper
    {
        /// <summary>
        /// Supplies the domain part of a username; without a domain, no directory lookup is
        /// attempted.
        /// </summary>
        private readonly IDomainHelper domainHelper;

        /// <summary>
        /// Initializes a new instance <see cref="ActiveDirectoryContextHelper"/> class.
        /// </summary>
        /// <param name="domainHelper">The domain helper.</param>
        public ActiveDirectoryContextHelper(IDomainHelper domainHelper)
        {
            this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
        }

        /// <inheritdoc/>
        [SupportedOSPlatform("windows")]
        public (string FirstName, string LastName) GetUserFullName(string username)
        {
            username = username ?? throw new ArgumentNullException(nameof(username));
            // Only the domain output is used; FindByIdentity still searches for the full username,
            // not the user part.
            if (domainHelper.TryGetUserAndDomain(username, out _, out string? domain))
            {
                try
                {
                    // The context and the found principal are disposed at the end of the try
                    // block, on every return path out of it.
                    using var principalContext = new PrincipalContext(ContextType.Domain, domain);
                    using UserPrincipal curUser = UserPrincipal.FindByIdentity(principalContext, username);
                    // FindByIdentity returns null when no principal matches; that case falls
                    // through to the empty tuple below.
                    if (curUser != null)
                    {
                        return (curUser.GivenName, curUser.Surname);
                    }
                }
                catch (Exception)
                {
                    // Directory errors, such as an unreachable domain, are swallowed and reported
                    // the same way as a user who is not found.
                    return (string.Empty, string.Empty);
                }
            }

            return (string.Empty, string.Empty);
        }

        /// <inheritdoc/>
        [SupportedOSPlatform("windows")]
        public UserInfoDto GetUserInfo(string username)
        {
            username = username ?? throw new ArgumentNullException(nameof(username));
            if (domainHelper.TryGetUserAndDomain(username, out _, out string? domain))
            {
                try
                {
                    using var principalContext = new PrincipalContext(ContextType.Domain, domain);
                    using UserPrincipal curUser = UserPrincipal.FindByIdentity(principalContext, username);
                    if (curUser != null)
                    {
                        // IsValid is true only on this path; every other return of this overload
                        // leaves all text fields empty and IsValid false.
                        return new UserInfoDto()
                        {
                            FirstName = curUser.GivenName,
                            LastName = curUser.Surname,
                            Email = curUser.EmailAddress,
                            Username = GetUserNameFromUserPrincipal(curUser),
                            IsValid = true
                        };
                    }
                }
                catch (Exception)
                {
                    return new UserInfoDto()
                    {
                        FirstName = string.Empty,
                        LastName = string.Empty,
                        Email = string.Empty,
                        Username = string.Empty,
                        IsValid = false
                    };
                }
            }

            return new UserInfoDto()
            {
                FirstName = string.Empty,
                LastName = string.Empty,
                Email = string.Empty,
                Username = string.Empty,
                IsValid = false
            };
        }

        /// <inheritdoc/>
        [SupportedOSPlatform("windows")]
        public UserInfoDto GetUserInfo(string username, PrincipalContext principalContext)
        {
            username = username ?? throw new ArgumentNullException(nameof(username));
            try
            {
                // The caller owns principalContext, and this method never disposes it, only the
                // principal found in it. A null context gives empty fields without IsValid being
                // assigned, as do the other empty results of this overload.
                if (principalContext == null)
                {
                    return new UserInfoDto()
                    {
                        FirstName = string.Empty,
                        LastName = string.Empty,
                        Email = string.Empty,
                        Username = string.Empty,
                    };
                }
                using UserPrincipal curUser = UserPrincipal.FindByIdentity(principalContext, username);
                if (curUser != null)
                {
                    return new UserInfoDto()
                    {
                        FirstName = curUser.GivenName,
                        LastName = curUser.Surname,
                        Email = curUser.EmailAddress,
                        Username = GetUserNameFromUserPrincipal(curUser),
                        IsValid = true
                    };
                }
            }
            catch (Exception)
            {
                return new UserInfoDto()
                {
                    FirstName = string.Empty,
                    LastName = string.Empty,
                    Email = string.Empty,
                    Username = string.Empty,
                };
            }

            return new UserInfoDto()
            {
                FirstName = string.Empty,
                LastName = string.Empty,
                Email = string.Empty,
                Username = string.Empty,
            };
        }

        [SupportedOSPlatform("windows")]
        private string GetUserNameFromUserPrincipal(UserPrincipal curUser)
        {
            return curUser!.Sid.Translate(typeof(System.Security.Principal.NTAccount)).ToString();
        }
    }
}
