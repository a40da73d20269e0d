/*
 * Pairs one bot with one job through their ids and navigations.
 */
namespace FoxCentral.Domain
{
    public class BotJob
    {
        public int BotId { get; set; }
        public Bot Bot { get; set; }

        public int JobId { get; set; }
        public Job Job { get; set; }
    }
}
