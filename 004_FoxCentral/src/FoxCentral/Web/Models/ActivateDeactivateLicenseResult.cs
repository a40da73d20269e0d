/*
 * Holds the outcome of a license activate or deactivate call: a success flag and an error message.
 */
namespace FoxCentral.Web.Models
{
	public class ActivateDeactivateLicenseResult
    {
        public bool Succeeded { get; set; }
        public string ErrorMessage { get; set; }
    }
}
