/*
 * Finds failed job instances that are due for another finish-report callback and records each
 * retry. GetFailedJobInstanceDtosToRetry projects every job instance into a
 * FailedRetryInstanceDto. It then filters the list in memory with a specification built from the
 * configured period and maximum retry count. RetryFailedJobInstanceDto sends the report through
 * the response service, then stores the returned callback event with its attempt number.
 */
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Services;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.Coordinators
{
    public class NwcRetryCoordinator : INwcRetryCoordinator
    {
        private readonly INwcResponseService nwcResponseService;

        private readonly NwcCallbackRetrySettings settings;
        private readonly FoxCentralContext dbContext;
        public NwcRetryCoordinator(FoxCentralContext dbContext, INwcResponseService nwcResponseService, NwcCallbackRetrySettings settings)
        {
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.nwcResponseService = nwcResponseService ?? throw new ArgumentNullException(nameof(nwcResponseService));
            this.settings = settings ?? throw new ArgumentNullException(nameof(settings));
        }

        public async Task<IList<FailedRetryInstanceDto>> GetFailedJobInstanceDtosToRetry()
        {
            var shouldAttemptRetryDtoSpec = new Domain.Specifications.FailedRetryInstanceDto
                .FailedRetryInstanceDtoShouldAttempt(settings.MillisecondPeriod, settings.MaxRetryCount);

            // The projection runs in the database, and the full result list is loaded before the
            // filter is applied.
            var failedRetryInstanceDtos = await this.dbContext.JobInstances
                .Select(JobInstanceFailedRetryMapper.FailedRetryProjection)
                .ToListAsync();

            // AsQueryable over the in-memory list lets the specification's expression be applied
            // as a LINQ-to-objects filter.
            return failedRetryInstanceDtos.AsQueryable()
                .Where(shouldAttemptRetryDtoSpec.ToExpression()).ToList();
        }

        public async Task RetryFailedJobInstanceDto(FailedRetryInstanceDto instanceToRetry, bool manualTrigger)
        {
            // only reach this function if response build is successful to prevent queue issues
            var nwcCallback = await this.nwcResponseService.BuildAndSendFinishReportFromFailedAttempt(instanceToRetry);
            
            nwcCallback.JobInstanceId = instanceToRetry.Id;
            nwcCallback.UserInitiated = manualTrigger;
            // If the most recent attempt is 2, a manual retry records 2 and an automatic retry
            // records 3, so only automatic retries move the count toward MaxRetryCount.
            if (manualTrigger)
            {
               // on a manual retry, keep the number the same
               nwcCallback.AttemptNumber = instanceToRetry.MostRecentCallbackEvent.AttemptNumber;
            }
            else
            {
               nwcCallback.AttemptNumber = instanceToRetry.MostRecentCallbackEvent.AttemptNumber + 1;
            }
            
            this.dbContext.NwcCallbackEvents.Add(nwcCallback);
           
            // The new callback event is persisted only after the send call has returned.
            await this.dbContext.SaveChangesAsync();
        }
    }
}
