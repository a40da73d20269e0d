/*
 * Names a machine and links it to a single job.
 */
namespace FoxCentral.Domain
{
    public class BotMachine
    {
        public int Id { get; set; }

        public string MachineName { get; set; }

        public Job Job { get; set; }
    }
}
