/*
 * Pairs a bot id with a nullable work item id; it has no behaviour.
 */
namespace FoxCentral.Web.Models
{
    public class ActiveBotDto
    {
        public int BotId { get; set; }
        public int? WorkItemId { get; set; }
    }
}
