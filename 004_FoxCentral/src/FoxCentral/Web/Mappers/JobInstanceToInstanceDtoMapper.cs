/*
 * Builds the summary DTO for a job instance: id, name, UTC start date, completion date, status,
 * errors, output and dataset flags, and failed and terminated counts. Map takes status from the
 * instance alone. MapDatasetInstance instead passes a caller-supplied work-item count and started
 * flag to the dataset status logic; otherwise the two build the same fields. No bot lookups are
 * made here.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Helpers;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Mappers
{
    public class JobInstanceToInstanceDtoMapper : IJobInstanceToInstanceDtoMapper
    {
        private readonly IInstanceHelper instanceHelper;
        private readonly IJobBotflowHelper jobBotflowHelper;
        
        public JobInstanceToInstanceDtoMapper(IInstanceHelper instanceHelper, IJobBotflowHelper jobBotflowHelper)
        {
            this.instanceHelper = instanceHelper ?? throw new ArgumentNullException(nameof(instanceHelper));
            this.jobBotflowHelper = jobBotflowHelper ?? throw new ArgumentNullException(nameof(jobBotflowHelper));
        }

        public InstanceDto Map(JobInstance instance)
        {
            instance = instance ?? throw new ArgumentNullException(nameof(instance));

            // Status, errors and HasOutput all come from this one helper result.
            var status = instanceHelper.GetInstanceStatus(instance);

            // Blank or whitespace names fall back to the job's botflow name.
            return new InstanceDto
            {
                Id = instance.Id,
                Name = string.IsNullOrWhiteSpace(instance.Name) ? jobBotflowHelper.GetJobBotflowName(instance.Job) : instance.Name,
                DateInitiated = instance.CreatedTimestamp.ToUniversalTime(),
                DateCompleted = instanceHelper.GetInstanceCompletedDate(instance),
                Status = status.Status,
                Errors = status.Errors,
                HasDataset = instance.HasDataset,
                HasOutput = status.HasOutput,
                FailedCount = instance.FailedCount,
                TerminatedCount = instance.TerminatedCount
            };
        }

        public InstanceDto MapDatasetInstance(JobInstance instance, int workItemCount, bool hasBeenStarted)
        {
            instance = instance ?? throw new ArgumentNullException(nameof(instance));

            // Only the status source differs from Map; the count and flag go straight to the
            // helper.
            var status = instanceHelper.GetStatusForDatasetInstance(instance, workItemCount, hasBeenStarted);

            return new InstanceDto
            {
                Id = instance.Id,
                Name = string.IsNullOrWhiteSpace(instance.Name) ? jobBotflowHelper.GetJobBotflowName(instance.Job) : instance.Name,
                DateInitiated = instance.CreatedTimestamp.ToUniversalTime(),
                DateCompleted = instanceHelper.GetInstanceCompletedDate(instance),
                Status = status.Status,
                Errors = status.Errors,
                HasDataset = instance.HasDataset,
                HasOutput = status.HasOutput,
                FailedCount = instance.FailedCount,
                TerminatedCount = instance.TerminatedCount
            };
        }
    }
}
