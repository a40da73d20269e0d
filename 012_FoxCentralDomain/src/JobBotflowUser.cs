/*
 * Links one job to one FoxCentralUser through JobId and UserId.
 */
namespace FoxCentral.Domain
{
    public class JobBotflowUser
    {
        public int Id { get; set; }

        public Job Job { get; set; }
        public int JobId { get; set; }

        public int UserId { get; set; }
        public FoxCentralUser User { get; set; }
    }
}
