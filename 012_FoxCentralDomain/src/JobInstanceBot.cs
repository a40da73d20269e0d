/*
 * Links a job instance to a bot; BotId is nullable, so a row may exist without a bot.
 */
namespace FoxCentral.Domain
{
    public class JobInstanceBot
    {
        public int Id { get; set; }
        
        public JobInstance JobInstance { get; set; }
        public int JobInstanceId { get; set; }

        public int? BotId { get; set; }
        public Bot Bot { get; set; }
    }
}
