/*
 * Extends UserViewModel with first and last name, email and a validity flag; the base class's JSON
 * keys are written alongside these.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class FullUserViewModel : UserViewModel
    {
        [JsonProperty("firstName")]
        public string FirstName { get; set; }

        [JsonProperty("lastName")]
        public string LastName { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("isValid")]
        public bool IsValid { get; set; }
    }
}
