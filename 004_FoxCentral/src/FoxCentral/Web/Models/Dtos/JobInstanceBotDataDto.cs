using FoxCentral.Web.Constants;

namespace FoxCentral.Web.Models.Dtos
{
    public class JobInstanceBotDataDto
    {
        /// <summary>
        /// The bot and job instance ids together identify the row.
        /// </summary>
        public int BotId { get; set; }
        public int JobInstanceId { get; set; }
        /// <summary>
        /// Gets or sets state of job-instance counters in Job-Instance-Bot
        /// </summary>
        public JobInstanceBotStatus Status { get; set; }
    }
}
