/*
 * Bundles a license key type, old and new startup configurations, and the list of service manager
 * steps to apply.
 */
using System.Collections.Generic;

namespace FoxCentral.Infrastructure.Configuration;

public interface IServiceRestartConfiguration
{
    public string LicenseKeyType { get; set; }
    public RpaStartupConfiguration OldConfiguration { get; set; }
    public RpaStartupConfiguration NewConfiguration { get; set; }
    public List<ServiceManagerStep> ServiceManagerSteps { get; set; }
}
