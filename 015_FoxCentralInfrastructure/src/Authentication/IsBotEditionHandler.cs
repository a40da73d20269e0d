/*
 * Authorization handler that compares the product key's bot-edition status with the flag in the
 * requirement. On a match it succeeds; otherwise it arranges for the response to carry status 403.
 */
using FoxCentral.Infrastructure.Providers;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;

namespace FoxCentral.Infrastructure.Authentication;

public class IsBotEditionHandler : AuthorizationHandler<IsBotEditionRequirement>
{
    private readonly IProductKeyMetadataAccessor productKeyInfoService;
    private readonly IHttpContextAccessor httpContextAccessor;

    public IsBotEditionHandler(IProductKeyMetadataAccessor productKeyInfoService, IHttpContextAccessor httpContextAccessor)
    {
        this.productKeyInfoService = productKeyInfoService ??
                                     throw new ArgumentNullException(nameof(productKeyInfoService));
        this.httpContextAccessor = httpContextAccessor ??
                                   throw new ArgumentNullException(nameof(httpContextAccessor));
    }

    protected override async Task HandleRequirementAsync(AuthorizationHandlerContext context,
        IsBotEditionRequirement requirement)
    {
        // A requirement of true lets only bot editions pass, and false lets only non-bot editions
        // pass; for example, false with a non-bot key succeeds.
        if (this.productKeyInfoService.IsBotEdition() != requirement.IsBotEdition)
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
        // OnStarting defers the change until headers are about to be sent, so this 403 is what the
        // client sees even if the pipeline sets another status first.
        httpContextAccessor.HttpContext.Response.OnStarting(async () =>
        {
            response.StatusCode = 403;
            await Task.CompletedTask;
        });
    }

}
