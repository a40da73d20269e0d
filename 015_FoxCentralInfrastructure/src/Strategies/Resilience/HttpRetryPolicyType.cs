/*
 * Names the retry policy kinds the factory can be asked to build.
 */
namespace FoxCentral.Infrastructure.Strategies.Resilience;

public enum HttpRetryPolicyType
{
    Default,
    RetryForever,
    RetryOnce
}
