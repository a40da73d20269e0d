/*
 * Checks whether a user with a given username exists by querying the EF Core context's
 * FoxCentralUsers set through a username specification.
 */
using System.Threading.Tasks;
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.Validations;

public class FoxCentralUserValidation : IFoxCentralUserValidation
{
    private readonly FoxCentralContext foxCentralContext;

    public FoxCentralUserValidation(FoxCentralContext foxCentralContext)
    {
        this.foxCentralContext = foxCentralContext;   
    }
    
    /// <summary>
    /// Loads the first matching user rather than counting, and returns true when one is found and
    /// false when none is.
    /// </summary>
    public async Task<bool> UserAlreadyExists(string username)
    {
        var user = await foxCentralContext.FoxCentralUsers
            .FirstOrDefaultAsync(
                new UserHasUsernameSpecification(username)
            );

        return(user != null);
    }
}
