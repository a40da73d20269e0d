/*
 * Reports version numbers to the license service: this application's build version under
 * ProductType.RPAC and the latest bot version under ProductType.RPAB. Both methods build a
 * ProductVersionUpdate from the major, minor and build components. Each sends it with an API key
 * fetched from the provider on every call.
 */
using Microsoft.Extensions.Logging;

using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.DTOs.LicenseApi.VersionInformation;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Services;

using ProductType = FoxCentral.Infrastructure.DTOs.LicenseApi.VersionInformation.ProductType;

namespace FoxCentral.Web.Helpers;

public class ProductVersionHelper : IProductVersionHelper
{
    private ILicenseServiceClient licenseServiceClient;
    private readonly BuildSettings buildSettings;
    private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
    private readonly IBotService botService;
    private readonly ILogger<ProductVersionHelper> logger;

    public ProductVersionHelper(
            ILicenseServiceClient licenseServiceClient,
            BuildSettings buildSettings,
            ILicenseAPIKeyProvider licenseApiKeyProvider,
            IBotService botService,
            ILoggerFactory loggerFactory
        )
    {
        this.licenseServiceClient = licenseServiceClient ?? throw new ArgumentNullException(nameof(licenseServiceClient));
        this.buildSettings = buildSettings ?? throw new ArgumentNullException(nameof(buildSettings));
        this.licenseApiKeyProvider = licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
        this.botService = botService ?? throw new ArgumentNullException(nameof(botService));
        this.logger = (loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory))).CreateLogger<ProductVersionHelper>();
    }

    public async Task UpdateRpacVersion()
    {
        if (System.Version.TryParse(buildSettings.BuildVersion, out var rpacVersion))
        {
            var productVersionUpdate = new ProductVersionUpdate
            {
                ProductType = ProductType.RPAC,
                VerMajor = rpacVersion.Major,
                VerMinor = rpacVersion.Minor,
                VerRev = rpacVersion.Build
            };
            var APIKey = licenseApiKeyProvider.GetAPIKey();
            await licenseServiceClient.SendUpdateVersionInformation(APIKey, productVersionUpdate);
        }
    }

    public async Task UpdateRpabVersion()
    {
        var botVersion = await botService.GetLatestBotVersion();
        // A missing bot version is logged as a warning and nothing is sent; the update is not
        // retried here.
        if(botVersion is null)
        {
            logger.LogWarning("Could not determine latest version of Example Bot.");
            return;
        }

        var productVersionUpdate = new ProductVersionUpdate
        {
            ProductType = ProductType.RPAB,
            VerMajor = botVersion.Major,
            VerMinor = botVersion.Minor,
            VerRev = botVersion.Build
        };
        var APIKey = licenseApiKeyProvider.GetAPIKey();
        await licenseServiceClient.SendUpdateVersionInformation(APIKey, productVersionUpdate);
        // Logged only after the send completes without throwing; exceptions from the client
        // propagate to the caller.
        logger.LogInformation("Successfully sent latest version of Example Bot to RPA API.");
    }
}
