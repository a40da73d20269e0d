/*
 * Authorization handler that looks up the current user by username and succeeds the admin
 * requirement only for a stored record with the Administrator role.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Infrastructure.DAL;
using Microsoft.AspNetCore.Authorization;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.Authentication;

public class IsAdminHandler : AuthorizationHandler<AdminRequirement>
{
    private readonly FoxCentralContext dbContext;

    public IsAdminHandler(FoxCentralContext dbContext)
    {
        this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
    }
    
    protected override async Task HandleRequirementAsync(AuthorizationHandlerContext context,
        AdminRequirement requirement)
    {
        var username = context.User.Identity!.Name!;

        var user = await this.dbContext.FoxCentralUsers.Where(new UserHasUsernameSpecification(username))
                    .FirstOrDefaultAsync();

        // Returning without calling Fail leaves the requirement unmet, so a missing record or any
        // other role denies access unless another handler succeeds it; the Enabled flag is not
        // checked here.
        if (user is null || user.Role != UserRole.Administrator)
        {
            return;
        }

        context.Succeed(requirement);
    }
}
