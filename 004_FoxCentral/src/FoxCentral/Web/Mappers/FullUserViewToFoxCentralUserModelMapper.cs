/*
 * Maps a full user view model back to a domain user, keeping only user name, enabled flag, id and
 * role; first name, last name, email and the validity flag are not carried over.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class FullUserViewToFoxCentralUserModelMapper : IMapper<FullUserViewModel, FoxCentralUser>
    {
        public FoxCentralUser Map(FullUserViewModel inputDto)
        {
            inputDto = inputDto ?? throw new ArgumentNullException(nameof(inputDto));

            FoxCentralUser result = new FoxCentralUser()
            {
                UserName = inputDto.UserName,
                Enabled = inputDto.Enabled,
                Id = inputDto.Id,
                Role = inputDto.Role,
            };

            return result;
        }
    }
}
