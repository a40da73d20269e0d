/*
 * Reduces a job to deletion event data carrying only the project's botflow signature; Project is
 * dereferenced without a check, so it must be non-null.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.Mappers;

namespace FoxCentral.Web.Mappers
{
    public class JobToUpdateDeletedDataMapper : IMapper<Job, BotflowUpdateDeletedData>
    {
        public BotflowUpdateDeletedData Map(Job jobWithProject)
        {
            return new BotflowUpdateDeletedData
            {
                BotflowSignature = jobWithProject.Project.BotflowSignature
            };
        }
    }
}
