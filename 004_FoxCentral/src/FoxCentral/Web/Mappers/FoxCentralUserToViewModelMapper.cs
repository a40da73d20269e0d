/*
 * Copies user name, enabled flag, id and role from a domain user into the basic view model, with
 * no directory lookup and no name or email fields.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class FoxCentralUserToViewModelMapper : IMapper<FoxCentralUser, UserViewModel>
    {
        public UserViewModel Map(FoxCentralUser inputDto)
        {
            UserViewModel result = new UserViewModel()
            {
                UserName = inputDto.UserName,
                Enabled = inputDto.Enabled,
                Id = inputDto.Id,
                Role = inputDto.Role
            };

            return result;
        }
    }
}
