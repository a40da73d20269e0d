/*
 * Refreshes the stored Rpac and Rpab product versions.
 */
namespace FoxCentral.Web.Helpers;

public interface IProductVersionHelper
{
    Task UpdateRpacVersion();
    Task UpdateRpabVersion();
}
