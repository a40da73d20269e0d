/*
 * Maps one application user to a full view model, copying the stored fields and filling first
 * name, last name and email from a directory lookup on the user name. It uses the helper's
 * single-argument GetUserInfo, so no PrincipalContext is created or shared here.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class FoxCentralUserToFullUserViewModelMapper : IMapper<FoxCentralUser, FullUserViewModel>
    {
        private readonly IActiveDirectoryContextHelper adContextHelper;

        public FoxCentralUserToFullUserViewModelMapper(IActiveDirectoryContextHelper adContextHelper)
        {
            this.adContextHelper = adContextHelper ?? throw new ArgumentNullException(nameof(adContextHelper));
        }

        public FullUserViewModel Map(FoxCentralUser inputDto)
        {
            // A null user throws before any directory lookup is made.
            inputDto = inputDto ?? throw new ArgumentNullException(nameof(inputDto));

            var userInfo = adContextHelper.GetUserInfo(inputDto.UserName);

            FullUserViewModel result = new FullUserViewModel()
            {
                UserName = inputDto.UserName,
                Enabled = inputDto.Enabled,
                Id = inputDto.Id,
                Role = inputDto.Role,
                FirstName = userInfo.FirstName,
                LastName = userInfo.LastName,
                Email = userInfo.Email,
                IsValid = true
            };

            return result;
        }
    }
}
