/*
 * Pairs a bot id with a job id, one link per instance.
 */
namespace FoxCentral.Domain.Dtos
{
    public class BotJobDto
    {
        public int BotId { get; set; }
        public int JobId { get; set; }
    }
}
