/*
 * Header name that NwcClient uses to carry the correlation id on callback posts.
 */
namespace FoxCentral.Infrastructure.Constants;

public static class NWCConstants
{
    public const string NwcCorrelationId = "x-ntx-correlation-id";
}
