/*
 * Two JSON counts: the botflows a bot is assigned to, and those where it is the only enabled bot.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class BotBotflowAssociationCountDto
    {
        [JsonProperty("totalBotflowsAssignedTo")]
        public int TotalBotflowsAssignedTo { get; set; }

        [JsonProperty("totalBotflowsAssignedToAndBeingTheOnlyEnabledBot")]
        public int TotalBotflowsAssignedToAndBeingTheOnlyEnabledBot { get; set; }
    }
}
