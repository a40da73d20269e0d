/*
 * Product type values in the licensing API's version information.
 */
namespace FoxCentral.Infrastructure.DTOs.LicenseApi.VersionInformation;

public enum ProductType
{
    RPAB,
    RPAC
}
