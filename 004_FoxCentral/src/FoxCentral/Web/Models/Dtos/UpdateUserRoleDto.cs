/*
 * Carries a user id, serialized as id, and a domain UserRole value, serialized as role.
 */
using Newtonsoft.Json;
using FoxCentral.Domain;

namespace FoxCentral.Web.Models.Dtos
{
    public class UpdateUserRoleDto
    {
        [JsonProperty("id")]
        public int UserId { get; set; }

        [JsonProperty("role")]
        public UserRole UserRole { get; set; }
    }
}
