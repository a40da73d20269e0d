/*
 * Tests how ServiceRestartConfiguration parses service-manager arguments into an ordered list of
 * steps plus new and old settings. The restart flag alone needs no values. The HTTPS update needs
 * the new-service values and throws with the missing flag's name when one is absent.
 */
using FoxCentral.Infrastructure.Configuration;
using Xunit;

namespace FoxCentral.Infrastructure.Tests;

public class ServiceRestartConfigurationTests
{
    /// <summary>
    /// Arguments come in flag-then-value pairs; there is no old thumbprint pair.
    /// </summary>
    private static readonly string[] HttpsArgs =
    {
        "--newthumbprint", "AB12", "--newserviceport", "8443", "--newserviceipaddress", "127.0.0.1",
        "--newserviceuri", "https://127.0.0.1:8443", "--oldserviceport", "443", "--oldserviceipaddress", "127.0.0.1",
    };

    [Fact]
    public void BothFlags_GiveBothStepsAndTheNewSettings()
    {
        var config = new ServiceRestartConfiguration(HttpsArgs.Concat(new[] { "--restartapp", "--updatehttpscert" }).ToArray());

        Assert.Equal(new[] { ServiceManagerStep.RestartService, ServiceManagerStep.UpdateHttpsHosting }, config.ServiceManagerSteps);
        Assert.Equal(8443, config.NewConfiguration.ServicePort);
        Assert.Equal("AB12", config.NewConfiguration.HttpsCertificateThumbprint);
        // No --oldthumbprint is given, so the old configuration has none.
        Assert.Null(config.OldConfiguration.HttpsCertificateThumbprint);
    }

    [Fact]
    public void RestartFlagAlone_NeedsNoValues()
    {
        var config = new ServiceRestartConfiguration(new[] { "--restartapp" });

        Assert.Equal(new[] { ServiceManagerStep.RestartService }, config.ServiceManagerSteps);
    }

    [Fact]
    public void HttpsUpdate_WithoutNewPort_Throws()
    {
        // Indexes 2 and 3 are "--newserviceport" and "8443", so the pair is removed together.
        var args = HttpsArgs.Where((_, i) => i != 2 && i != 3).Append("--updatehttpscert").ToArray();

        var ex = Assert.Throws<ArgumentNullException>(() => new ServiceRestartConfiguration(args));
        Assert.Equal("--newserviceport", ex.ParamName);
    }
}
