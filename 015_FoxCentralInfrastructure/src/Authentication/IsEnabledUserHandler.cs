/*
 * Authorization handler that succeeds when the current user's name matches a stored user record
 * whose Enabled flag is set, regardless of role.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Infrastructure.DAL;
using Microsoft.AspNetCore.Authorization;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.Authentication;

public class IsEnabledUserHandler : AuthorizationHandler<IsEnabledUserRequirement>
{
    private readonly FoxCentralContext dbContext;

    public IsEnabledUserHandler(FoxCentralContext dbContext)
    {
        this.dbContext = dbContext;
    }

    protected override async Task HandleRequirementAsync(AuthorizationHandlerContext context, IsEnabledUserRequirement requirement)
    {
        var username = context.User.Identity!.Name!;
        FoxCentralUser? user = await this.dbContext.FoxCentralUsers.Where(new UserHasUsernameSpecification(username)).FirstOrDefaultAsync();

        // An unknown username and a disabled account both leave the requirement unmet without
        // calling Fail.
        if (user is null || !user.Enabled)
        {
            return;
        }

        context.Succeed(requirement);
    }
}
