/*
 * Stores the latest Rpac and Rpab versions reported by the server version service whenever they
 * differ from the configured ones. An update writes a copy of the options with one version
 * replaced, and the Rpab path then also refreshes the application context.
 */
using FoxCentral.Web.StartupConfiguration.Config.AppSettings;
using Microsoft.Extensions.Options;

namespace FoxCentral.Web.Helpers;

public class ProductVersionHelper : IProductVersionHelper
{
    private readonly ApplicationInfoOptions _applicationInfo;
    private readonly IServerVersionService _serverVersionService;
    private readonly IApplicationInfoService _applicationInfoService;
    private readonly IApplicationContext _applicationContext;

    public ProductVersionHelper(
        IOptions<ApplicationInfoOptions> applicationInfoAccessor,
        IServerVersionService serverVersionService,
        IApplicationInfoService applicationInfoService,
        IApplicationContext applicationContext)
    {
        _applicationInfo = applicationInfoAccessor.Value;
        _serverVersionService = serverVersionService;
        _applicationInfoService = applicationInfoService;
        _applicationContext = applicationContext;
    }

    public async Task UpdateRpacVersion()
    {
        var rpacVersion = await _serverVersionService.GetRpacVersionAsync();
        // The with expression copies the options captured at construction, so _applicationInfo
        // itself keeps the old version for later comparisons.
        if (ProdVersionIsInvalid(_applicationInfo.RpacVersion, rpacVersion))
            await _applicationInfoService.UpdateApplicationInfo(_applicationInfo with { RpacVersion = rpacVersion! });
    }

    public async Task UpdateRpabVersion()
    {
        var rpabVersion = await _serverVersionService.GetRpabVersionAsync();
        if (ProdVersionIsInvalid(_applicationInfo.RpabVersion, rpabVersion))
        {
            await _applicationInfoService.UpdateApplicationInfo(_applicationInfo with { RpabVersion = rpabVersion! });
            await _applicationContext.RefreshApplicationInfo();
        }
    }

    /// <summary>
    /// True only when a version was reported and it differs from the current one; a null report
    /// never triggers an update.
    /// </summary>
    private static bool ProdVersionIsInvalid(string? currentProdVersion, string? latestProdVersion) =>
        latestProdVersion != null && currentProdVersion != latestProdVersion;
}
