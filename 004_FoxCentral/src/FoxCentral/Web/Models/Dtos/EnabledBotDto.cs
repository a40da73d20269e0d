/*
 * Carries a bot id and a flag saying whether it is enabled.
 */
namespace FoxCentral.Web.Models.Dtos
{
    public class EnabledBotDto
    {
        public int BotId { get; set; }
        public bool Enabled { get; set; }
    }
}
