/*
 * Models a user with a role, an enabled flag, a preferences string, access requests and a log of
 * page requests. AddUserEvent appends to that log, and Validate enforces the username and
 * administrator rules through IValidatableObject.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Domain
{
    public class FoxCentralUser : IValidatableObject
    {
        public int Id { get; set; }
        
        [Display(Name = "Username")]
        public string UserName { get; set; }

        [Display(Name = "FirstName")]
        public string FirstName { get; set; }
        
        [Display(Name = "LastName")]
        public string LastName { get; set; }
        
        public bool Enabled { get; set; }
        public UserRole Role { get; set; }
        public List<AccessRequest> AccessRequests { get; set; }
        public List<UserEvent> UserEvents { get; set; }
        public string Prefs { get; set; }

        /// <summary>
        /// Creates the event list on first use, then appends an event stamped with the current UTC
        /// time and no message, carrying the request path, method, caller address, machine name and
        /// load time.
        /// </summary>
        public void AddUserEvent(string requestPath, string requestMethod, string ipAddress, string machineName, long sElapsedMilliseconds)
        {
            if (UserEvents == null)
            {
                UserEvents = new List<UserEvent>();
            }

            UserEvents.Add(new UserEvent
            {
                FoxEvent = FoxEvent.Now(),
                HttpMethod = requestMethod,
                PageUrl = requestPath,
                UserIpAddress = ipAddress,
                UserMachineName = machineName,
                LoadTime = sElapsedMilliseconds
            });
        }

        /// <summary>
        /// Yields both errors when both apply: a null, empty or whitespace username fails, and an
        /// Administrator with Enabled false fails.
        /// </summary>
        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            if (string.IsNullOrEmpty(UserName) || string.IsNullOrWhiteSpace(UserName))
            {
                yield return new ValidationResult("Username is required.", new []{ "UserName" });
            }
            
            if (Role == UserRole.Administrator && !Enabled)
            {
                yield return new ValidationResult("An Administrator cannot be disabled.", new [] {"Enabled"});
            }
        }
    }
}
