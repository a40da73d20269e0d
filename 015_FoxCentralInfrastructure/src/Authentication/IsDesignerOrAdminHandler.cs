/*
 * Authorization handler that loads the current user by username and succeeds when the record
 * exists, is enabled, and has either the Designer or the Administrator role.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Infrastructure.DAL;
using Microsoft.AspNetCore.Authorization;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.Authentication;

public class IsDesignerOrAdminHandler : AuthorizationHandler<IsDesignerOrAdminRequirement>
{
    private readonly FoxCentralContext dbContext;
    
    public IsDesignerOrAdminHandler(FoxCentralContext dbContext)
    {
        this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
    }

    protected override async Task HandleRequirementAsync(AuthorizationHandlerContext context, IsDesignerOrAdminRequirement requirement)
    {
        var username = context.User.Identity!.Name!;

        var user = await this.dbContext.FoxCentralUsers
                    .Where(new UserHasUsernameSpecification(username))
                    .FirstOrDefaultAsync();

        // && binds tighter than ||, so the role test reads as neither Designer nor Administrator;
        // a disabled Administrator still fails.
        if (user is null || !user.Enabled || user.Role != UserRole.Designer && user.Role != UserRole.Administrator)
        {
            return;
        }

        context.Succeed(requirement);
    }
}
