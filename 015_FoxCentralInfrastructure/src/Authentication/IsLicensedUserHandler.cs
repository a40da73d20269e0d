/*
 * Authorization handler that grants the valid-license requirement only when both a product key and
 * a license API key are configured and the product key metadata reports a valid license. Each
 * failing path, including an exception while reading that metadata, registers a callback that sets
 * status 403 when the response starts and leaves the requirement unmet. Configuration presence is
 * checked first, so the metadata is never read while either key is missing.
 */
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Repositories;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;

namespace FoxCentral.Infrastructure.Authentication;

public class IsLicensedUserHandler : AuthorizationHandler<RequiresValidLicenseRequirement>
{
    private readonly IProductKeyMetadataAccessor productKeyInfoService;
    private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
    private readonly IHttpContextAccessor httpContextAccessor;
    private readonly IProductKeyProvider productKeyProvider;
    private readonly IAnalyticsConfigurationRepository analyticsConfigurationRepository;

    public IsLicensedUserHandler(IProductKeyMetadataAccessor productKeyInfoService,
        ILicenseAPIKeyProvider licenseApiKeyProvider, IProductKeyProvider productKeyProvider,
        IAnalyticsConfigurationRepository analyticsConfigurationRepository, IHttpContextAccessor httpContextAccessor)
    {
        this.productKeyInfoService = productKeyInfoService ??
                                     throw new ArgumentNullException(nameof(productKeyInfoService));
        this.licenseApiKeyProvider = licenseApiKeyProvider ??
                                     throw new ArgumentNullException(nameof(licenseApiKeyProvider));
        this.productKeyProvider = productKeyProvider ?? throw new ArgumentNullException(nameof(productKeyProvider));
        this.analyticsConfigurationRepository = analyticsConfigurationRepository ??
                                                throw new ArgumentNullException(
                                                    nameof(analyticsConfigurationRepository));
        this.httpContextAccessor = httpContextAccessor ??
                                   throw new ArgumentNullException(nameof(httpContextAccessor));
    }

    protected override async Task HandleRequirementAsync(AuthorizationHandlerContext context,
        RequiresValidLicenseRequirement requirement)
    {
        // Both keys must be present; if either IsSet returns false, the metadata lookup is skipped
        // entirely.
        if (!(this.productKeyProvider.IsSet() && this.licenseApiKeyProvider.IsSet()))
        {
            SendResponse(this.httpContextAccessor);
            return;
        }

        // Any exception from the metadata lookup, of any type, is swallowed and treated as an
        // invalid license.
        try
        {
            var licenseInfo = this.productKeyInfoService.GetProductKeyInformation();

            // A null result counts the same as a result whose IsValid is false.
            if (licenseInfo is null || !licenseInfo.IsValid)
            {
                SendResponse(this.httpContextAccessor);
                return;
            }
        }
        catch (Exception)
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

        // The 403 is applied from OnStarting, so it takes effect when headers are sent rather than
        // immediately.
        httpContextAccessor.HttpContext.Response.OnStarting(async () =>
        {
            response.StatusCode = 403;
            await Task.CompletedTask;
        });
    }
}
