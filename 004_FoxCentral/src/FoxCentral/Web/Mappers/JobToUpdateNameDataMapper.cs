/*
 * Builds rename event data for a job: its id and current name, the project's botflow signature,
 * the domain from the domain helper and the local machine name. Project is read without a check,
 * so it must be non-null, and the name sent is whatever Name holds at the time of the call.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Helpers;

namespace FoxCentral.Web.Mappers
{
    public class JobToUpdateNameDataMapper : IMapper<Job, BotflowUpdateNameData>
    {
        private readonly IDomainHelper domainHelper;

        public JobToUpdateNameDataMapper(IDomainHelper domainHelper)
        {
            this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
        }

        public BotflowUpdateNameData Map(Job jobWithProject)
        {
            return new BotflowUpdateNameData()
            {
                BotflowId = jobWithProject.Id,
                Domain = domainHelper.TryGetDomainName(),
                MachineName = System.Environment.MachineName,
                BotflowSignature = jobWithProject.Project.BotflowSignature,
                BotflowName = jobWithProject.Name
            };
        }
    }
}
