/*
 * Carries the status of a user validation and the username it concerns.
 */
using FoxCentral.Web.Constants;

namespace FoxCentral.Web.Models
{
    public class ValidateUserResult
    {
        public ValidateUserStatus Status { get; set; }
        public string Username { get; set; }
    }
}
