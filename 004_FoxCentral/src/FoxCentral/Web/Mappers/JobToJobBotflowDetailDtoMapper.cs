/*
 * Builds the detail DTO for a job's botflow, including publish state, schedules, bot ids and three
 * content flags: has steps, has input variables and requires a dataset. The flags come from values
 * stored on the project file content when all three are set and HasSteps is true. Otherwise the
 * encrypted file is read as JSON, and the flags are derived through the botflow and dataset
 * helpers. Schedules are mapped one by one through the injected schedule mapper.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers
{
    public class JobToJobBotflowDetailDtoMapper : IMapper<Job, JobBotflowDetailDto>
    {
        private readonly IEncryptedFileService encryptedFileService;
        private readonly IMapper<Schedule, ScheduleDto> scheduleToDtoMapper;
        private readonly IDatasetHelper datasetHelper;
        private readonly IJobBotflowHelper jobBotflowHelper;

        public JobToJobBotflowDetailDtoMapper(IJobBotflowHelper jobBotflowHelper,
            IEncryptedFileService encryptedFileService,
            IMapper<Schedule, ScheduleDto> scheduleToDtoMapper,
            IDatasetHelper datasetHelper)
        {
            this.jobBotflowHelper = jobBotflowHelper ?? throw new ArgumentNullException(nameof(jobBotflowHelper));
            this.encryptedFileService = encryptedFileService ?? throw new ArgumentNullException(nameof(encryptedFileService));
            this.scheduleToDtoMapper = scheduleToDtoMapper ?? throw new ArgumentNullException(nameof(scheduleToDtoMapper));
            this.datasetHelper = datasetHelper ?? throw new ArgumentNullException(nameof(datasetHelper));
        }

        public JobBotflowDetailDto Map(Job inputDto)
        {
            inputDto = inputDto ?? throw new ArgumentNullException(nameof(inputDto));

            bool? hasSteps = false;
            bool? botflowHasInputVariables = false;
            bool? botflowRequiresDataset = false;
            var fileContent = inputDto?.Project?.File?.Content;
            // Stored flags are used only when all three are non-null and HasSteps is not false; a
            // stored HasSteps of false forces a reread even when the other two are set.
            if (fileContent == null || fileContent.HasSteps == null || fileContent.HasInputVariables == null || 
                fileContent.RequiresDataset == null || fileContent.HasSteps == false)
            {
                var fileContentAsJson = encryptedFileService.GetFileContentAsJson(inputDto.Project?.File);
                // A null or empty JSON string gives false, since a null Length makes the lifted
                // comparison false.
                hasSteps = fileContentAsJson?.Length > 0;
                // Both helpers run only when there are steps, so with no content both flags stay
                // false without any parsing.
                botflowHasInputVariables = hasSteps.GetValueOrDefault() && jobBotflowHelper.DoesBotflowHaveInputVariables(fileContentAsJson);
                botflowRequiresDataset = hasSteps.GetValueOrDefault() && datasetHelper.IsDatasetRequired(fileContentAsJson);
            }
            else
            {
                hasSteps = fileContent.HasSteps;
                botflowHasInputVariables = fileContent.HasInputVariables;
                botflowRequiresDataset = fileContent.RequiresDataset;
            }
            // A job with no project counts as unpublished and not allowing multiple instances.
            bool isPublished = inputDto.Project != null ? inputDto.Project.IsPublished : false;
            bool isMultipleBotflowInstances = inputDto.Project != null ? inputDto.Project.AllowMultipleBotflowInstances : false;

            // A null Schedules gives an empty list, and HasSchedule below is false for both null
            // and empty.
            var scheduleDtos = new List<ScheduleDto>();
            if (inputDto.Schedules != null)
            {
                foreach (var schedule in inputDto.Schedules)
                {
                    scheduleDtos.Add(scheduleToDtoMapper.Map(schedule));
                }
            }
            
            // HasFile is always false here, and BotIds is null when the job has no bot collection.
            return new JobBotflowDetailDto
            {
                JobBotflowId = inputDto.Id,
                JobBotflowName = jobBotflowHelper.GetJobBotflowName(inputDto),
                Description = inputDto.Description,
                EditedBy = inputDto.EditedBy,
                HasFile = false, 
                HasSchedule = inputDto.Schedules != null ? inputDto.Schedules.Count > 0 : false,
                LastEdited = inputDto.LastEdited.ToUniversalTime(),
                IsPublished = isPublished,
                BotIds = inputDto.Bots == null ? null : inputDto.Bots?.Select(b => b.BotId).ToList(),
                AllowManualStart = inputDto.AllowManualStart,
                Schedules = scheduleDtos,
                BotflowContentId = inputDto.ProjectId,
                DatasetFilePath = inputDto.DatasetFilePath,
                HasSteps = hasSteps,
                HasInputVariables = botflowHasInputVariables,
                RequiresDataset = botflowRequiresDataset,
                AllowMultipleBotflowInstances = isMultipleBotflowInstances
            };
        }
    }
}
