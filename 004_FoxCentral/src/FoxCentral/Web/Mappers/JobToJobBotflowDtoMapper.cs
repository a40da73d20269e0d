/*
 * Builds the summary DTO for a job's botflow. It does not read the file; it asks the helper for
 * the stored content length by content id. The botflow counts as having steps only when that
 * length exceeds the configured minimum, so a length equal to the minimum means no steps. A job
 * with no project or no file gets length 0.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers
{
    public class JobToJobBotflowDtoMapper : IMapper<Job, JobBotflowDto>
    {
        private readonly IJobBotflowHelper jobBotflowHelper;

        public JobToJobBotflowDtoMapper(IJobBotflowHelper jobBotflowHelper)
        {
            this.jobBotflowHelper = jobBotflowHelper ?? throw new ArgumentNullException(nameof(jobBotflowHelper));
        }

        public JobBotflowDto Map(Job inputDto)
        {
            inputDto = inputDto ?? throw new ArgumentNullException(nameof(inputDto));

            // ContentId is read with .Value, so a file whose ContentId is null throws
            // InvalidOperationException here.
            long fileSize = inputDto.Project != null && inputDto.Project.File != null ? jobBotflowHelper.GetBotflowContentLengthById(inputDto.Project.File.ContentId.Value) : 0;
            bool hasSteps = fileSize > JobBotflowDefault.BotflowMinLength;
            bool isPublished = inputDto.Project != null ? inputDto.Project.IsPublished : false;

            return new JobBotflowDto
            {
                JobBotflowId = inputDto.Id,
                JobBotflowName = jobBotflowHelper.GetJobBotflowName(inputDto),
                Description = inputDto.Description,
                EditedBy = inputDto.EditedBy,
                HasSchedule = inputDto.Schedules != null ? inputDto.Schedules.Count > 0 : false,
                LastEdited = inputDto.LastEdited.ToUniversalTime(),
                IsPublished = isPublished,
                AllowManualStart = inputDto.AllowManualStart,
                BotflowContentId = inputDto.ProjectId,
                HasSteps = hasSteps
            };
        }
    }
}
