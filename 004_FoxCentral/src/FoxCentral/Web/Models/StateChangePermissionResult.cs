/*
 * Answers whether a state change is allowed, with a message alongside.
 */
namespace FoxCentral.Web.Models
{
    public class StateChangePermissionResult
    {
        public bool Permitted { get; set; }
        public string Message { get; set; }
    }
}
