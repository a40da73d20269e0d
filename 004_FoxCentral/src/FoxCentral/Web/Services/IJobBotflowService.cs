/*
 * Declares the job botflow contract: create, read, update and delete, running with input
 * variables, bot assignment, publishing, start events, schedules, dataset paths, user permissions,
 * and a group of bulk maintenance methods. Most per-botflow methods also take the acting username.
 * Every member returns a Task except GetRunningInstances.
 */
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using Newtonsoft.Json.Linq;

namespace FoxCentral.Web.Services
{
    public interface IJobBotflowService
    {
        /// <summary>
        /// Takes and returns the same detail DTO type, so the caller gets the created botflow back
        /// in the shape it sent.
        /// </summary>
        Task<JobBotflowDetailDto> CreateJobBotflow(JobBotflowDetailDto createJobBotFlow, string username);

        Task DeleteJobBotflow(int jobBotflowId);

        Task UpdateJobBotflow(JobBotflowDetailDto jobBotflowDto, string username);

        Task UpdateJobBotflowName(UpdateJobBotflowNameDto updateJobBotflowNameDto, string username);

        Task UpdateJobBotflowDescription(UpdateJobBotflowDescriptionDto updateJobBotflowDescriptionDto, string username);

        Task<List<JobBotflowDto>> GetJobBotflows(string username);

        Task<JobBotflowDto> GetJobBotflow(int id, string username);

        Task<JobBotflowDetailDto> GetJobBotflowDetail(int id);

        /// <summary>
        /// A caller that omits botId passes -1, so implementations have to treat -1 apart from a
        /// real bot id.
        /// </summary>
        Task<int> RunJobBotflow(int id, JObject inputVariables, string username, int botId = -1);

        Task UpdateJobBotflowBots(UpdateJobBotflowBotDto updateBotflowBotDto, string username);

        Task PublishUnpublishJobBotflow(int jobBotflowId, bool isPublished, string username);

        Task<List<InputVariableDto>> GetInputVariables(int jobBotflowId, string username);

        Task DeleteJobBotflowStartEvent(DeleteJobBotflowStartEventDto deleteJobBotflowStartEventDto, string username);

        Task<ScheduleDto> AddScheduleEvent(ScheduleDto scheduleDto, int jobBotflowId, string username);

        Task<ScheduleDto> UpdateScheduleEvent(ScheduleDto scheduleDto, int jobBotflowId, string username);

        Task<JobBotflowDetailDto> UpdateManualStart(int jobBotflowId, string username);

        /// <summary>
        /// From here through MarkAllJobBotflowAsUpdatedAfterRazorUpgrade, no method takes a botflow
        /// id or a username, at most a flag. Each one therefore acts on a set the implementation
        /// chooses, not on a botflow the caller names.
        /// </summary>
        Task RemoveDatasetFromJobBotflows(bool isRazorDataset);

        Task RemoveBotMachineFromJobBotflows();

        Task CreateJobForUnattachedBotflows();

        Task RemoveSchedules();

        Task UnpublishJobBotflowsAndEnsureOnlyOneBotAssigned(bool ensureOnlyOneBotAssigned);

        Task UnpublishJobBotflowsThatHaveNoManualStartAndEnsureOnlyOneBotAssigned(bool ensureOnlyOneBotAssigned);

        Task<bool> DoJobBotflowsNeedToBeUpdatedForRazorUpgrade();

        Task UpdateNamesThatNeedToBeUpdated();

        Task MarkAllJobBotflowAsUpdatedAfterRazorUpgrade();

        /// <summary>
        /// This is the only synchronous member; it returns a list of ints for one job botflow id.
        /// </summary>
        List<int> GetRunningInstances(int jobBotflowId);

        Task UpdateJobBotflowDatasetFilePath(UpdateDatasetFilePathDto updateDatasetFilePathDto, string username);

        Task<BotflowWithErrorDto> CheckBotflowForError(int jobBotflowId);

        Task SetBotflowsLastPublished();

        Task AssignUsersToJobBotflow(JobBotflowUserPermissionDto jobBotflowUserPermissionDto, string username);

        Task<JobBotflowUserPermissionDetailDto> GetBotflowPermissionInfo(int jobBotflowId);

        Task UpdateDeletedBotflows();

        Task UpdateSchedulesWithDefaultTimeZone();

        Task<string> GetJobBotflowName(int jobBotflowId);

        Task<BotflowMetadataResultDto> GetBotflowsWithMetadata();

        /// <summary>
        /// Takes a view model instead of a DTO and takes no username, unlike the other per-botflow
        /// update methods.
        /// </summary>
        Task UpdateAllowConcurrentInstancesAsync(UpdateBotflowConcurrentInstancesViewModel updateBotflowConcurrentInstances);
    }
}
