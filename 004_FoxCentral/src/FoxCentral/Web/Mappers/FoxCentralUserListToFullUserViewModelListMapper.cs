/*
 * Maps a list of application users to full view models, taking first name, last name and email
 * from a directory lookup through the context helper. The domain helper gives each user name's
 * domain. One PrincipalContext is opened per distinct domain on first use and reused for later
 * users of that domain. Every context opened is disposed in the finally block, whether mapping
 * finishes or throws. The output keeps input order, one entry per user.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using System.DirectoryServices.AccountManagement;
using System.Runtime.Versioning;

namespace FoxCentral.Web.Mappers
{
    public class FoxCentralUserListToFullUserViewModelListMapper : IMapper<List<FoxCentralUser>, List<FullUserViewModel>>
    {
        private readonly IActiveDirectoryContextHelper adContextHelper;
        private readonly IDomainHelper domainHelper;

        public FoxCentralUserListToFullUserViewModelListMapper(IActiveDirectoryContextHelper adContextHelper, IDomainHelper domainHelper)
        {
            this.adContextHelper = adContextHelper ?? throw new ArgumentNullException(nameof(adContextHelper));
            this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
        }

        [SupportedOSPlatform("windows")]
        public List<FullUserViewModel> Map(List<FoxCentralUser> inputDto)
        {
            inputDto = inputDto ?? throw new ArgumentNullException(nameof(inputDto));
            var foxCentralUserViewModels = new List<FullUserViewModel>(inputDto.Count);

            // Cache of contexts keyed by domain, local to this call; it owns every context it
            // holds until the finally block.
            var pcs = new Dictionary<string, PrincipalContext>();
            try
            {
                foreach (var foxCentralUser in inputDto)
                {
                    domainHelper.TryGetUserAndDomain(foxCentralUser.UserName, out _, out string domain);
                    if (!pcs.ContainsKey(domain))
                    {
                        PrincipalContext pc = null;
                        // A failed connection is swallowed and null is stored for that domain, so
                        // later users of the same domain do not retry and their lookup is given
                        // null.
                        try
                        {
                            pc = new PrincipalContext(ContextType.Domain, domain);
                        }
                        catch (Exception) { }

                        pcs.TryAdd(domain, pc);
                    }

                    // The key always exists at this point because it was added above when missing,
                    // though its value may be null.
                    var userInfo = adContextHelper.GetUserInfo(foxCentralUser.UserName, pcs[domain]);

                    FullUserViewModel foxCentralUserViewModel = new FullUserViewModel()
                    {
                        UserName = foxCentralUser.UserName,
                        Enabled = foxCentralUser.Enabled,
                        Id = foxCentralUser.Id,
                        Role = foxCentralUser.Role,
                        LastName = userInfo.LastName,
                        FirstName = userInfo.FirstName,
                        Email = userInfo.Email,
                        IsValid = true
                    };
                    foxCentralUserViewModels.Add(foxCentralUserViewModel);
                }
            }
            finally
            {
                // Null entries left by failed connections are skipped by the null-conditional
                // call.
                foreach (var pc in pcs.Values)
                {
                    pc?.Dispose();
                }
            }
            return foxCentralUserViewModels;
        }
    }
}
