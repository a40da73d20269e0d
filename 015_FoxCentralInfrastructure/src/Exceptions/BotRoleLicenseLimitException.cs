/*
 * Raised when a bot role reaches its license limit, keeping the role and the limit as properties
 * beside the formatted message.
 */
using System;

namespace FoxCentral.Infrastructure.Exceptions
{
    public class BotRoleLicenseLimitException : Exception
    {
        public string RoleType { get; }
        public int Limit { get; }

        /// <summary>
        /// For example, ("Attended", 5) produces the message "Attended bot role license limit of 5
        /// has been reached."
        /// </summary>
        public BotRoleLicenseLimitException(string roleType, int limit)
            : base($"{roleType} bot role license limit of {limit} has been reached.")
        {
            RoleType = roleType;
            Limit = limit;
        }
    }
}
