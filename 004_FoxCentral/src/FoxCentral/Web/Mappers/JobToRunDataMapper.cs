/*
 * Builds run event data for a job: its name, id, the project's signature and publish flag, the
 * domain from the domain helper and the local machine name. Project is dereferenced without a
 * check, so it must be non-null. Each call counts as one run, so exactly one of PublishedRuns and
 * UnpublishedRuns is 1; a published project gives 1 and 0.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Helpers;

namespace FoxCentral.Web.Mappers
{
    public class JobToRunDataMapper : IMapper<Job, BotflowRunData>
    {
        private readonly IDomainHelper domainHelper;

        public JobToRunDataMapper(IDomainHelper domainHelper)
        {
            this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
        }

        public BotflowRunData Map(Job jobWithProject)
        {
            return new BotflowRunData()
            {
                BotflowFileName = jobWithProject.Name,
                BotflowId = jobWithProject.Id,
                Domain = domainHelper.TryGetDomainName(),
                MachineName = Environment.MachineName,
                Published = jobWithProject.Project.IsPublished,
                PublishedRuns = jobWithProject.Project.IsPublished == true ? 1 : 0,
                UnpublishedRuns = !jobWithProject.Project.IsPublished ? 1 : 0,
                BotflowSignature = jobWithProject.Project.BotflowSignature
            };
        }
    }
}
