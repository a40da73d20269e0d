/*
 * Actions a service restart configuration can list: restarting the service or updating HTTPS
 * hosting.
 */
namespace FoxCentral.Infrastructure.Configuration;

public enum ServiceManagerStep
{
    RestartService,
    UpdateHttpsHosting
}
