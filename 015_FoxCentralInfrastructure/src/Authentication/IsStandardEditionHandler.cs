/*
 * Authorization handler that compares the product key's standard-edition status with the
 * requirement's flag. It succeeds on a match and otherwise schedules a 403 status for the
 * response.
 */
using FoxCentral.Infrastructure.Providers;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;

namespace FoxCentral.Infrastructure.Authentication;

public class IsStandardEditionHandler : AuthorizationHandler<IsStandardEditionRequirement>
{
    private readonly IProductKeyMetadataAccessor productKeyInfoService;
    private readonly IHttpContextAccessor httpContextAccessor;

    public IsStandardEditionHandler(
        IProductKeyMetadataAccessor productKeyInfoService,
        IHttpContextAccessor httpContextAccessor)
    {
        this.productKeyInfoService = productKeyInfoService ??
                                     throw new ArgumentNullException(nameof(productKeyInfoService));
        this.httpContextAccessor = httpContextAccessor ??
                                   throw new ArgumentNullException(nameof(httpContextAccessor));
    }

    protected override async Task HandleRequirementAsync(AuthorizationHandlerContext context,
        IsStandardEditionRequirement requirement)
    {
        // With the requirement set to false, only non-standard editions pass; with true, only
        // standard editions do.
        if (this.productKeyInfoService.IsStandardEdition() != requirement.IsStandardEdition)
        {
            SendResponse(this.httpContextAccessor);
            return;
        }

        context.Succeed(requirement);
        await Task.CompletedTask;
    }

    private static void SendResponse(IHttpContextAccessor httpContextAccessor)
    {
        var response = httpContextAccessor.HttpContext!.Response;
        // The response object is captured before registering, so the callback sets the status on
        // that same response once headers are about to be written.
        httpContextAccessor.HttpContext.Response.OnStarting(async () =>
        {
            response.StatusCode = 403;
            await Task.CompletedTask;
        });
    }
}
