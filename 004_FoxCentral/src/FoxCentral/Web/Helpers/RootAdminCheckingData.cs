/*
 * Status text and error messages from root admin checking.
 */
namespace FoxCentral.Web.Helpers;

public class RootAdminCheckingData
{
    public string RootAdminConfigurationStatus { get; set; } = null!;
    public string RootAdminConfigurationErrorMessages { get; set; } = null!;
}
