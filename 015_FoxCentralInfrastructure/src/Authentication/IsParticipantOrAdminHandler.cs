/*
 * Authorization handler that loads the current user by username and succeeds when the record
 * exists, is enabled, and holds the Participant or Administrator role.
 */
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Infrastructure.DAL;
using Microsoft.AspNetCore.Authorization;
using Microsoft.EntityFrameworkCore;
using FoxCentral.Domain;

namespace FoxCentral.Infrastructure.Authentication;

public class IsParticipantOrAdminHandler : AuthorizationHandler<IsParticipantOrAdminRequirement>
{
    private readonly FoxCentralContext dbContext;
    
    public IsParticipantOrAdminHandler(FoxCentralContext dbContext)
    {
        this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
    }

    protected override async Task HandleRequirementAsync(AuthorizationHandlerContext context, IsParticipantOrAdminRequirement requirement)
    {
        var username = context.User.Identity!.Name!;

        var user = await this.dbContext.FoxCentralUsers
                    .Where(new UserHasUsernameSpecification(username))
                    .FirstOrDefaultAsync();

        // Any other role, such as Designer, fails even when enabled, and a disabled Participant or
        // Administrator also fails.
        if (user is null || !user.Enabled || (user.Role != UserRole.Participant && user.Role != UserRole.Administrator))
        {
            return;
        }

        context.Succeed(requirement);
    }
}
