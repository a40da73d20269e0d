/*
 * Manages botflows for the web layer, where a botflow is a Job row linked to a Project and its
 * encrypted file. It lists, reads, creates, renames, deletes, publishes, runs and schedules
 * botflows, and manages their bot assignments and user permissions. Most public methods load a Job
 * through the EF Core context with the navigation properties they need, check the caller through
 * the user service, change the tracked entities and save them with SaveChangesAsync. Deletions,
 * renames and publish changes are also reported to the license server through the license client,
 * using a key from the API key provider. Runs are started through the work coordinator, and the
 * work tracker supplies the ids of running instances. The parameterless and flag-driven methods at
 * the end make bulk passes over all jobs, such as unpublishing, reassigning bots, filling in time
 * zones and resending data to the license server.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Coordinators;
using FoxCentral.Domain.Specifications.Project;
using FoxCentral.Domain.Specifications.Job;
using FoxCentral.Domain.Specifications.Bots;
using FoxCentral.Domain.Specifications.JobBotflowUser;
using FoxCentral.Infrastructure.Settings;
using NorroVex;
using Microsoft.EntityFrameworkCore;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using FoxCentral.Web.Mappers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Infrastructure.DTOs.LicenseApi;
using System.Text;
using Microsoft.Data.SqlClient;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Services
{
    /// <summary>
    /// The class keeps no per-call state of its own, so anything shared between its methods lives
    /// in the injected EF Core context and that context's change tracker.
    /// </summary>
    public class JobBotflowService : IJobBotflowService
    {
        /// <summary>
        /// Every method reads and writes through this one context, so SaveChangesAsync in any
        /// method also saves whatever else the same context instance is tracking at that moment.
        /// </summary>
        private readonly FoxCentralContext dbContext;
        private readonly IMapper<Job, JobBotflowDetailDto> jobToJobBotflowDetailMapper;
        private readonly IEncryptedFileService encryptedFileService;
        private readonly IJobBotflowHelper jobBotflowHelper;
        private readonly IWorkCoordinator workCoordinator;
        /// <summary>
        /// Turns the CVar list read from a botflow's content into the DTOs that GetInputVariables
        /// returns.
        /// </summary>
        private IMapper<List<CVar>, List<FoxCentral.Domain.Dtos.InputVariableDto>> inputVarMapper;
        private readonly IScheduleHelper scheduleHelper;
        private readonly IMapper<Schedule, ScheduleDto> scheduleToScheduleDtoMapper;
        /// <summary>
        /// Used only by UpdateJobBotflowBots, to limit a botflow to a single bot on the standard
        /// edition.
        /// </summary>
        private readonly IProductKeyMetadataAccessor licenseMetadataProvider;
        private readonly IMapper<Project, BotflowDeletedData> projectToDeletedDataMapper;
        private readonly ILicenseServiceClient licenseClient;
        private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
        private readonly IWorkTracker workTracker;
        private readonly IUserService userService;
        /// <summary>
        /// Supplies PermissionSetLimit, the largest permission count that AssignUsersToJobBotflow
        /// accepts: explicit users plus one for each "all" flag that is set.
        /// </summary>
        private readonly BotflowPermissionSettings botflowPermissionSettings;
        private readonly IMapper<Job, JobBotflowDto> jobToJobBotflowMapper;
        private readonly IMapper<Job, BotflowUpdateNameData> jobToUpdateNameDataMapper;
        private readonly IMapper<Job, BotflowUpdateDeletedData> jobToUpdateDeletedDataMapper;
        private readonly IMapper<Project, BotflowPublishedData> projectToPublishedDataMapper;

        /// <summary>
        /// Every dependency is required, and a null argument throws ArgumentNullException naming
        /// that parameter, so a wrong registration fails when the service is built rather than on
        /// first use.
        /// </summary>
        public JobBotflowService(
            FoxCentralContext dbContext,
            IMapper<Job, JobBotflowDetailDto> jobToJobBotflowDetailMapper,
            IEncryptedFileService encryptedFileService,
            IJobBotflowHelper jobBotflowHelper,
            IWorkCoordinator workCoordinator,
            IMapper<List<CVar>, List<FoxCentral.Domain.Dtos.InputVariableDto>> inputVarMapper,
            IScheduleHelper scheduleHelper,
            IMapper<Schedule, ScheduleDto> scheduleToScheduleDtoMapper,
            IProductKeyMetadataAccessor licenseMetadataProvider,
            ILicenseServiceClient licenseClient,
            ILicenseAPIKeyProvider licenseApiKeyProvider,
            IMapper<Project, BotflowDeletedData> projectToDeletedDataMapper,
            IMapper<Job, JobBotflowDto> jobToJobBotflowMapper,
            IWorkTracker workTracker,
            IUserService userService,
            BotflowPermissionSettings botflowPermissionSettings,
            IMapper<Job, BotflowUpdateNameData> jobToUpdateNameDataMapper,
            IMapper<Job, BotflowUpdateDeletedData> jobToUpdateDeletedDataMapper,
            IMapper<Project, BotflowPublishedData> projectToPublishedDataMapper)
        {
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.jobToJobBotflowDetailMapper = jobToJobBotflowDetailMapper ?? throw new ArgumentNullException(nameof(jobToJobBotflowDetailMapper));
            this.encryptedFileService = encryptedFileService ?? throw new ArgumentNullException(nameof(encryptedFileService));
            this.jobBotflowHelper = jobBotflowHelper ?? throw new ArgumentNullException(nameof(jobBotflowHelper));
            this.workCoordinator = workCoordinator ?? throw new ArgumentNullException(nameof(workCoordinator));
            this.inputVarMapper = inputVarMapper ?? throw new ArgumentNullException(nameof(inputVarMapper));
            this.scheduleHelper = scheduleHelper ?? throw new ArgumentNullException(nameof(scheduleHelper));
            this.scheduleToScheduleDtoMapper = scheduleToScheduleDtoMapper ?? throw new ArgumentNullException(nameof(scheduleToScheduleDtoMapper));
            this.licenseMetadataProvider = licenseMetadataProvider ?? throw new ArgumentNullException(nameof(licenseMetadataProvider));
            this.licenseClient = licenseClient ?? throw new ArgumentNullException(nameof(licenseClient));
            this.licenseApiKeyProvider = licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
            this.projectToDeletedDataMapper = projectToDeletedDataMapper ?? throw new ArgumentNullException(nameof(projectToDeletedDataMapper));
            this.jobToJobBotflowMapper = jobToJobBotflowMapper ?? throw new ArgumentNullException(nameof(jobToJobBotflowMapper));
            this.workTracker = workTracker ?? throw new ArgumentNullException(nameof(workTracker));
            this.userService = userService ?? throw new ArgumentNullException(nameof(userService));
            this.botflowPermissionSettings = botflowPermissionSettings ?? throw new ArgumentNullException(nameof(botflowPermissionSettings));
            this.jobToUpdateNameDataMapper = jobToUpdateNameDataMapper ?? throw new ArgumentNullException(nameof(jobToUpdateNameDataMapper));
            this.jobToUpdateDeletedDataMapper = jobToUpdateDeletedDataMapper ?? throw new ArgumentNullException(nameof(jobToUpdateDeletedDataMapper));
            this.projectToPublishedDataMapper = projectToPublishedDataMapper ?? throw new ArgumentNullException(nameof(projectToPublishedDataMapper));
        }

        /// <summary>
        /// Returns the non-deleted botflows the user may see, each with the number of the stored
        /// version whose ContentId matches the project file's current content. A blank username, or
        /// a username with no user record, throws ArgumentException.
        /// </summary>
        public async Task<List<JobBotflowDto>> GetJobBotflows(string username)
        {
            if (string.IsNullOrWhiteSpace(username))
            {
                throw new ArgumentException(nameof(username));
            }

            var user = await userService.GetUserByUsername(username);

            if (user is null)
            {
                throw new ArgumentException("User does not exist.");
            }

            // Project.File is included because the version lookup below reads ContentId through
            // it. Soft-deleted jobs and jobs the user has no permission for are filtered out
            // inside the query.
            var jobs = await this.dbContext.Jobs
                .Include(job => job.Project)
                .ThenInclude(p => p.File)
                .Include(job => job.Schedules)
                .Include(job => job.JobBotflowUsers)
                .Where(new JobIsNotDeletedSpecification())
                .Where(new JobUserHasPermissionSpecification(user))
                .ToListAsync();

            // The DTOs are mapped before any version is looked up, and the loop below updates them
            // in place by matching JobBotflowId against the job's Id.
            var AllBotflows = jobs.Select(jobToJobBotflowMapper.Map).ToList();

            foreach (Job botflow in jobs)
            {
                // Runs one query per job. A job whose current content has no matching version
                // keeps whatever BotflowVersionNumber the mapper gave it.
                var botflowVersion = await dbContext.BotflowVersions
                    .FirstOrDefaultAsync(x => x.ContentId == botflow.Project.File.ContentId);

                if (botflowVersion != null)
                {
                    var JobBotflowDto = AllBotflows.FirstOrDefault(x => x.JobBotflowId == botflow.Id);

                    if (JobBotflowDto != null)
                    {
                        JobBotflowDto.BotflowVersionNumber = botflowVersion.VersionNumber;
                    }
                }
            }

            return AllBotflows;
        }

        /// <summary>
        /// Soft-deletes a job and its project, stops the job's running instances, removes its
        /// schedules and user links, and prunes the project's version history. The five newest
        /// versions are kept but flagged as deleted, while older versions and their file content
        /// rows are deleted with raw SQL. Every exception, including the NotFoundException for a
        /// missing job, leaves this method wrapped in an ApplicationException.
        /// </summary>
        public async Task DeleteJobBotflow(int jobId)
        {
            try
            {
                var job = await this.GetJob(jobId);

                if (job is null)
                {
                    throw new NotFoundException("Job does not exist");
                }

                // Instance ids come from the work tracker through GetRunningInstances.
                var runningInstances = this.GetRunningInstances(jobId);

                foreach (var instanceId in runningInstances)
                {
                    // Each instance is paused and then terminated, one instance at a time, before
                    // any database change is made.
                    await this.workCoordinator.PauseJobInstanceAsync(instanceId);
                    await this.workCoordinator.TerminateJobInstanceAsync(instanceId);
                }

                // These flags are changes to tracked entities, so they reach the database only at
                // the final SaveChangesAsync, which runs after the license server has been
                // notified.
                job.IsDeleted = true;
                job.Project.IsPublished = false;

                job.Project.IsDeleted = true;

                // GetJob loaded the schedules, so each Remove marks a tracked row for deletion;
                // the rows are deleted when the final SaveChangesAsync runs.
                foreach (var scheduleBotflow in job.Schedules)
                {
                    dbContext.Schedules.Remove(scheduleBotflow);
                }

                // RemoveRange enumerates the query, which loads the job's permission rows so they
                // can be marked for deletion.
                dbContext.JobBotflowUser.RemoveRange(dbContext.JobBotflowUser.Where(new JobBotflowUserHasJobIdSpecification(jobId)));

                if (job.Project != null)
                {
                    var projectId = job.Project.Id;

                    // 1) Fetch all versions of the project
                    var allVersions = await dbContext.BotflowVersions
                        .Where(v => v.ProjectId == projectId)
                        .Select(v => new { Entity = v, v.Id, v.ProjectId, v.ContentId, v.CreatedDate, v.IsDeleted })
                        .ToListAsync();

                    // Each version is projected together with its entity, so the split below
                    // happens in memory without a second query. Entities returned by this tracking
                    // query stay tracked, so the soft-delete flags set on them are saved with the
                    // job.
                    if (allVersions.Count > 0)
                    {
                        // 2) Compute the newest 5 (kept as soft-deleted) and the rest (hard-deleted) in-memory
                        var softTargets = allVersions
                            .OrderByDescending(v => v.CreatedDate)
                            .Take(5)
                            .Select(v => v.Entity)
                            .ToList();

                        // Example: with eight versions created on days 1 to 8, the versions from
                        // days 8 down to 4 become softTargets and those from days 1 to 3 go into
                        // toHardDelete. With five or fewer versions, toHardDelete is empty and
                        // none of the SQL below runs.
                        var softIds = softTargets
                            .Select(v => v.Id)
                            .ToList();

                        var toHardDelete = allVersions
                            .Where(v => !softIds.Contains(v.Id))
                            .Select(v => v.Entity)
                            .ToList();

                        // 3) Soft delete the newest ones
                        foreach (var t in softTargets)
                        {
                            // DeletedOn is set on every kept version, including one that was
                            // already flagged, so it records the time of this deletion.
                            if (!t.IsDeleted) t.IsDeleted = true;
                            t.DeletedOn = DateTime.UtcNow;
                        }

                        // 4) Null out BasedOnVersionId references before deleting those versions
                        if (toHardDelete.Count > 0)
                        {
                            // PostgreSQL's forms beside the T-SQL: its own parameters, names quoted to keep their case.
                            var isPostgreSql = dbContext.Database.IsNpgsql();
                            // Creates a provider-specific parameter so the same name and value
                            // pairs work with either Npgsql or SqlClient. Only parameter names are
                            // written into the SQL text, never the values.
                            Func<string, object, object> parameter = (name, value) => isPostgreSql ? new Npgsql.NpgsqlParameter(name, value) : new SqlParameter(name, value);
                            // The update and the version delete both use this list: @projectId
                            // followed by one @id parameter for each kept version.
                            var updateParams = new List<object>
                            {
                                parameter("@projectId", projectId)
                            };
                            // Example: softIds [41, 40, 39] produce " AND Id <> @id0 AND Id <>
                            // @id1 AND Id <> @id2", with @id0=41, @id1=40 and @id2=39. The same
                            // clause text is used in both statements below.
                            var exclusionClause = new StringBuilder();
                            // Build an exclusion to avoid nulling references to softIds
                            for (var i = 0; i < softIds.Count; i++)
                            {
                                var paramName = $"@id{i}";
                                updateParams.Add(parameter(paramName, softIds[i]));
                                // PostgreSQL gets the column name in double quotes so its case
                                // matches the table definition, while SQL Server takes it
                                // unquoted.
                                exclusionClause.Append(isPostgreSql ? $" AND \"Id\" <> {paramName}" : $" AND Id <> {paramName}");
                            }

                            // Sets BasedOnVersionId to null on every version of the project that
                            // points at a version about to be deleted, including kept versions, so
                            // no remaining row refers to a deleted one.
                            var updateSql = isPostgreSql ? $@"
                                UPDATE ""BotflowVersions"" SET ""BasedOnVersionId"" = NULL
                                WHERE ""ProjectId"" = @projectId AND ""BasedOnVersionId"" IN (
                                      SELECT ""Id"" FROM ""BotflowVersions"" WHERE ""ProjectId"" = @projectId {exclusionClause});" : $@"
                                UPDATE dbo.BotflowVersions
                                SET BasedOnVersionId = NULL
                                WHERE ProjectId = @projectId
                                  AND BasedOnVersionId IN (
                                      SELECT Id
                                      FROM dbo.BotflowVersions
                                      WHERE ProjectId = @projectId
                                        {exclusionClause}
                                  );";

                            // Raw SQL runs immediately and bypasses the change tracker, unlike the
                            // entity changes above, which wait for SaveChangesAsync.
                            await dbContext.Database.ExecuteSqlRawAsync(updateSql, updateParams.ToArray());

                            // 5) Gather ContentIds before hard-deleting versions
                            var deleteContentIds = await dbContext.BotflowVersions
                                .Where(v => v.ProjectId == projectId && !softIds.Contains(v.Id) && v.ContentId > 0)
                                .Select(v => v.ContentId)
                                .Distinct()
                                .ToListAsync();

                            // 6) Delete those versions directly
                            var sqlBV = isPostgreSql ? $@"DELETE FROM ""BotflowVersions"" WHERE ""ProjectId"" = @projectId {exclusionClause};" : $@"
                                DELETE BV
                                FROM dbo.BotflowVersions BV
                                WHERE BV.ProjectId = @projectId
                                  {exclusionClause};";
                            // Deletes every version of the project not listed in softIds, using
                            // the same parameter array as the update. The ContentIds were read
                            // before this because the rows no longer exist afterwards.
                            await dbContext.Database.ExecuteSqlRawAsync(sqlBV, updateParams.ToArray());

                            // The query left out content ids of zero or less, and Distinct means
                            // each remaining id gets exactly one parameter.
                            if (deleteContentIds.Count > 0)
                            {
                                var sqlParams = new List<object>();
                                var placeholders = new StringBuilder();

                                // Example: ids [12, 15] produce the placeholder text "@cid0,
                                // @cid1" and the parameters @cid0=12 and @cid1=15.
                                for (int i = 0; i < deleteContentIds.Count; i++)
                                {
                                    sqlParams.Add(parameter($"@cid{i}", deleteContentIds[i]));
                                    if (i > 0) placeholders.Append(", ");
                                    placeholders.Append($"@cid{i}");
                                }

                                var deleteFileContentSql = isPostgreSql ? $@"DELETE FROM ""FileContent"" WHERE ""Id"" IN ({placeholders});" : $@"
                                    DELETE FC
                                    FROM dbo.FileContent FC
                                    WHERE FC.Id IN ({placeholders});";

                                // Deletes the FileContent rows that belonged to the deleted
                                // versions.
                                await dbContext.Database.ExecuteSqlRawAsync(deleteFileContentSql, sqlParams.ToArray());
                            }
                        }
                    }
                }

                // Notify license server about botflow deletion
                var licenseApiKey = licenseApiKeyProvider.GetAPIKey();

                // The project is mapped after its IsDeleted and IsPublished flags were changed in
                // memory. The call comes before SaveChangesAsync, so if it throws, the tracked
                // flag changes are not saved, although the raw SQL above has already run.
                var botflowDeletedData = projectToDeletedDataMapper.Map(job.Project);
                await licenseClient.SendBotflowDeletedFlag(licenseApiKey, botflowDeletedData);

                // Saves, in one call, the job and project flags, the version soft-deletes, the
                // schedule removals and the user-link removals.
                await this.dbContext.SaveChangesAsync();
            }
            catch (Exception ex)
            {
                // Callers receive an ApplicationException with the original exception as
                // InnerException, so a missing job does not reach them as NotFoundException.
                throw new ApplicationException($"An error occurred while deleting job botflow {jobId}.", ex);
            }
        }

        /// <summary>
        /// Updates a job's name and description after the existence, access and duplicate-name
        /// checks, in that order. A null field in the DTO keeps the stored value. NameUpdated is
        /// set on every successful call, and no license notification is sent.
        /// </summary>
        public async Task UpdateJobBotflow(JobBotflowDetailDto jobBotflow, string username)
        {
            _ = jobBotflow ?? throw new ArgumentNullException(nameof(jobBotflow));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));
            var job = await this.GetJob(jobBotflow.JobBotflowId);

            if (job is null)
            {
                throw new NotFoundException("Job does not exist");
            }

            // Access is checked before the name check, so a user without access gets
            // BotflowPermissionException whether or not the name is taken.
            bool userAllowed = await userService.IsUserAllowedToAccessBotflow(job, username);
            if (!userAllowed)
            {
                throw new BotflowPermissionException("User does not have access to the botflow.");
            }

            bool hasJobNameAlreadyBeenUsed = await jobBotflowHelper.HasJobNameAlreadyBeenUsed(jobBotflow.JobBotflowId, jobBotflow.JobBotflowName);

            if (hasJobNameAlreadyBeenUsed)
            {
                throw new InvalidOperationException("Job name has already been used by another job.");
            }

            // A null name keeps the current one, but an empty string is stored as given.
            job.Name = jobBotflow.JobBotflowName ?? job.Name;

            job.Description = jobBotflow.Description ?? job.Description;

            job.LastEdited = DateTimeOffset.UtcNow;

            job.EditedBy = jobBotflowHelper.GetFullname(username);

            job.NameUpdated = true;

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Creates an empty encrypted project file, a job that points to it and a permission link
        /// for the creator inside one serializable transaction, then returns the new job's detail
        /// DTO. The duplicate-name check runs before the transaction opens.
        /// </summary>
        public async Task<JobBotflowDetailDto> CreateJobBotflow(JobBotflowDetailDto createJobBotFlow, string username)
        {
            _ = createJobBotFlow ?? throw new ArgumentNullException(nameof(createJobBotFlow));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));
            bool hasJobNameAlreadyBeenUsed = false;
            // A blank name skips the uniqueness check because CreateJob replaces it with the
            // helper's default name.
            if (!string.IsNullOrWhiteSpace(createJobBotFlow.JobBotflowName))
            {
                hasJobNameAlreadyBeenUsed = await jobBotflowHelper.HasJobNameAlreadyBeenUsed(createJobBotFlow.JobBotflowId, createJobBotFlow.JobBotflowName);
            }

            if (hasJobNameAlreadyBeenUsed)
            {
                // Loads the job that already uses the name so the exception's Data can carry its
                // id and name. Both entries are null if no job has exactly that name.
                var existingJob = await this.dbContext.Jobs
                    .FirstOrDefaultAsync(x => x.Name == createJobBotFlow.JobBotflowName);

                var errorException = new InvalidOperationException("Botflow name is already in use.");
                errorException.Data["id"] = existingJob?.Id;
                errorException.Data["name"] = existingJob?.Name;

                throw errorException;
            }

            // Serializable isolation. The using declaration disposes the transaction when the
            // method exits, and disposing a transaction that was never committed rolls it back.
            using var transaction = await dbContext.Database.BeginTransactionAsync(System.Data.IsolationLevel.Serializable);
            // Passes a new GUID string, the username and an empty byte array. The returned project
            // id is what links the job to its file.
            int newFileProjectId = await this.encryptedFileService.CreateProjectWithFileAsync(Guid.NewGuid().ToString(), username, new byte[0]);

            var newJob = await this.CreateJob(username, createJobBotFlow.JobBotflowName, createJobBotFlow.Description, newFileProjectId);

            FoxCentralUser? user = await userService.GetUserByUsername(username);

            newJob.CreatedDate = DateTimeOffset.UtcNow;
            // CreatedBy is set to -1 when the user lookup returns null.
            newJob.CreatedBy = user != null ? user.Id : -1;

            await this.dbContext.Jobs.AddAsync(newJob);
            // The job is saved first so that newJob.Id has a value before the permission link
            // below uses it.
            await this.dbContext.SaveChangesAsync();

            // When the username has no user record, no JobBotflowUser row is created.
            if (user != null)
            {
                dbContext.JobBotflowUser.Add(new JobBotflowUser()
                {
                    JobId = newJob.Id,
                    UserId = user.Id
                });
                await this.dbContext.SaveChangesAsync();
            }

            // The commit makes the new job and its permission link durable together.
            transaction.Commit();

            return jobToJobBotflowDetailMapper.Map(newJob);
        }

        /// <summary>
        /// Builds a Job that is not yet saved; callers add it to the context themselves. A blank
        /// name is replaced by the helper's default name, and NameUpdated starts as true.
        /// </summary>
        private async Task<Job> CreateJob(string username, string jobBotflowName, string jobBotflowDescription, int projectId)
        {
            var newJob = new Job
            {
                Name = string.IsNullOrWhiteSpace(jobBotflowName) ? await jobBotflowHelper.GetDefaultName() : jobBotflowName,
                Description = jobBotflowDescription,
                LastEdited = DateTimeOffset.UtcNow,
                EditedBy = jobBotflowHelper.GetFullname(username),
                ProjectId = projectId,
                NameUpdated = true,
                CreatedInRazorAndNeedsToBeUpdated = false
            };

            return newJob;
        }

        /// <summary>
        /// Renames a job after the existence, access and uniqueness checks, saves the change, then
        /// sends the new name to the license server as a one-item list. Because the save comes
        /// first, a failed license call leaves the rename in the database.
        /// </summary>
        public async Task UpdateJobBotflowName(UpdateJobBotflowNameDto updateJobBotflowNameDto, string username)
        {
            _ = updateJobBotflowNameDto ?? throw new ArgumentNullException(nameof(updateJobBotflowNameDto));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));

            var job = await this.GetJob(updateJobBotflowNameDto.JobBotflowId);

            if (job is null)
            {
                throw new NotFoundException("Job does not exist");
            }

            bool userAllowed = await userService.IsUserAllowedToAccessBotflow(job, username);
            if (!userAllowed)
            {
                throw new BotflowPermissionException("User does not have access to the botflow.");
            }

            bool hasJobNameAlreadyBeenUsed = await jobBotflowHelper.HasJobNameAlreadyBeenUsed(updateJobBotflowNameDto.JobBotflowId, updateJobBotflowNameDto.JobBotflowName);

            if (hasJobNameAlreadyBeenUsed)
            {
                throw new InvalidOperationException("Job name has already been used by another job.");
            }

            // The name is assigned exactly as given, null included; UpdateJobBotflow instead keeps
            // the old name when the new one is null.
            job.Name = updateJobBotflowNameDto.JobBotflowName;

            job.LastEdited = DateTimeOffset.UtcNow;

            job.EditedBy = jobBotflowHelper.GetFullname(username);

            job.NameUpdated = true;

            await this.dbContext.SaveChangesAsync();

            var botflowUpdateNameData = new List<BotflowUpdateNameData>() { jobToUpdateNameDataMapper.Map(job) };

            var licenseApiKey = licenseApiKeyProvider.GetAPIKey();
            await licenseClient.SendBotflowUpdateName(licenseApiKey, botflowUpdateNameData);
        }

        /// <summary>
        /// Replaces the description, null included, after the existence and access checks. There is
        /// no duplicate check and no license call, and NameUpdated is left unchanged.
        /// </summary>
        public async Task UpdateJobBotflowDescription(UpdateJobBotflowDescriptionDto updateJobBotflowDescriptionDto, string username)
        {
            _ = updateJobBotflowDescriptionDto ?? throw new ArgumentNullException(nameof(updateJobBotflowDescriptionDto));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));

            var job = await this.GetJob(updateJobBotflowDescriptionDto.JobBotflowId);

            if (job is null)
            {
                throw new NotFoundException("Job does not exist");
            }

            bool userAllowed = await userService.IsUserAllowedToAccessBotflow(job, username);
            if (!userAllowed)
            {
                throw new BotflowPermissionException("User does not have access to the botflow.");
            }

            job.Description = updateJobBotflowDescriptionDto.Description;

            job.LastEdited = DateTimeOffset.UtcNow;

            job.EditedBy = jobBotflowHelper.GetFullname(username);

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Loads the job with its bots, schedules and project file content so the detail mapper can
        /// use them. A missing job throws NotFoundException.
        /// </summary>
        public async Task<JobBotflowDetailDto> GetJobBotflowDetail(int id)
        {
            var job = await this.GetJobById(id);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            return jobToJobBotflowDetailMapper.Map(job);
        }

        /// <summary>
        /// Returns an empty string for an unknown id instead of throwing.
        /// </summary>
        public async Task<string> GetJobBotflowName(int jobBotflowId)
        {
            var jobSpecification = new JobHasIdSpecification(jobBotflowId);

            var job = await this.dbContext.Jobs
                .FirstOrDefaultAsync(jobSpecification);

            return job?.Name ?? string.Empty;
        }

        /// <summary>
        /// Returns one botflow for a user, with the number and comment of the version whose
        /// ContentId matches the project's current file. Unknown, soft-deleted and inaccessible
        /// jobs each throw a different exception.
        /// </summary>
        public async Task<JobBotflowDto> GetJobBotflow(int id, string username)
        {
            var jobSpecification = new JobHasIdSpecification(id);

            var job = await this.dbContext.Jobs
                .Include(j => j.Project)
                .ThenInclude(p => p.File)
                .Include(j => j.Schedules)
                .FirstOrDefaultAsync(jobSpecification);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            if (job.IsDeleted)
            {
                throw new ArgumentNullException("JobBotflow has been deleted");
            }

            bool userAllowed = await userService.IsUserAllowedToAccessBotflow(job, username);
            if (!userAllowed)
            {
                throw new BotflowPermissionException("User does not have access to the botflow.");
            }

            // The project is queried again by ProjectId without an Include. Its File is still
            // available because this context already tracks the same Project and File, which the
            // query above loaded with ThenInclude.
            var project = await dbContext.Projects.FirstOrDefaultAsync(x => x.Id == job.ProjectId);

            var currentContentId = project?.File?.ContentId;
            // When currentContentId is null, the lookup compares ContentId with null.
            var botflowVersion = await dbContext.BotflowVersions.FirstOrDefaultAsync(x => x.ContentId == currentContentId);

            var versionNumber = botflowVersion?.VersionNumber;
            var versionComment = botflowVersion?.VersionComment;

            var jobBotflowDto = jobToJobBotflowMapper.Map(job);

            // The number and comment are set only when a matching version exists; otherwise the
            // values from the mapper remain.
            if (versionNumber.HasValue)
            {
                jobBotflowDto.BotflowVersionNumber = versionNumber.Value;
                jobBotflowDto.BotflowVersionComment = versionComment;
            }

            return jobBotflowDto;
        }

        /// <summary>
        /// Loads a job with its bots, its schedules and its project file including the encrypted
        /// content bytes, or returns null when no job has the id.
        /// </summary>
        private async Task<Job?> GetJobById(int id)
        {
            var jobSpecification = new JobHasIdSpecification(id);

            var job = await this.dbContext.Jobs
                .IncludeBots()
                .Include(j => j.Project)
                .ThenInclude(p => p.File)
                .ThenInclude(f => f.Content)
                .Include(j => j.Schedules)
                .FirstOrDefaultAsync(jobSpecification);
            return job;
        }

        /// <summary>
        /// Starts a run and returns the id the work coordinator gives it. The checks run in this
        /// order: the job exists, the user has access, the decrypted content is not empty, and the
        /// botflow is published. An unpublished botflow can still run when a botId of 1 or more is
        /// given; the default of -1 requires it to be published.
        /// </summary>
        public async Task<int> RunJobBotflow(int id, JObject inputVariables, string username, int botId = -1)
        {
            var jobSpecification = new JobHasIdSpecification(id);

            var job = await this.dbContext.Jobs.Include(j => j.Project)
                .ThenInclude(p => p.File)
                .ThenInclude(f => f.Content)
                .FirstOrDefaultAsync(jobSpecification);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            bool userAllowed = await userService.IsUserAllowedToAccessBotflow(job, username);
            if (!userAllowed)
            {
                throw new BotflowPermissionException("User does not have access to the botflow.");
            }

            byte[]? fileContent = job.Project?.File?.Content?.Bytes;
            // The content is decrypted only to check that the botflow has steps; the decrypted
            // bytes are not passed on.
            byte[]? decryptedContent = this.encryptedFileService.GetUnprotectedFileContent(fileContent);

            if (decryptedContent == null || decryptedContent.Length == 0)
            {
                throw new InvalidOperationException("JobBotflow does not have steps defined.");
            }

            // Example: an unpublished botflow with botId 0 or -1 throws, while the same botflow
            // with botId 3 runs.
            if (job.Project is null || (!job.Project.IsPublished && botId < 1))
            {
                throw new InvalidOperationException("JobBotflow is not published or bot Id is invalid.");
            }

            var fullname = jobBotflowHelper.GetFullname(username);

            // These are the input variables declared in the botflow. When there are none, the run
            // starts without inputs and the supplied JObject is ignored.
            var cvarInputVariableList = jobBotflowHelper.GetCVarInputVariableList(job);

            if (cvarInputVariableList == null || cvarInputVariableList.Count == 0)
            {
                return await this.workCoordinator.CreateAndInstanceJob(id, fullname, botId);
            }

            // ToObject is called on inputVariables here, so at this point it must not be null.
            Dictionary<string, object?>? jInputVariables = inputVariables.ToObject<Dictionary<string, object?>>();

            var requiredVars = cvarInputVariableList
                .Where(i => i.InputVarRequired == true)
                .ToList();

            // When no variable is required and no values were supplied, the overload without
            // inputs is used; otherwise the supplied values are merged with the stored
            // definitions.
            if (requiredVars.Count == 0 && (jInputVariables == null || jInputVariables.Count == 0))
            {
                return await this.workCoordinator.CreateAndInstanceJob(id, fullname, botId);
            }

            // Keyed by variable name, so two stored variables with the same name make ToDictionary
            // throw.
            var storedInputVariables = cvarInputVariableList.ToDictionary(cVariable => cVariable.Name, CVariableMapper.MapCVarToCVariable);

            var inputVars = jobBotflowHelper.GetInputVariablesForRunningJob(jInputVariables, storedInputVariables);

            return await this.workCoordinator.CreateAndInstanceJob(id, inputVars, fullname, botId);
        }

        /// <summary>
        /// Replaces the job's bot assignments with the given ids by comparing them with the current
        /// BotJob rows. A null or empty list removes all bots. On the standard edition exactly one
        /// id must be given, and every id must name an existing bot that does not have
        /// AccessRequested set.
        /// </summary>
        public async Task UpdateJobBotflowBots(UpdateJobBotflowBotDto updateBotflowBotDto, string username)
        {
            _ = updateBotflowBotDto ?? throw new ArgumentNullException(nameof(updateBotflowBotDto));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));

            var jobSpecification = new JobHasIdSpecification(updateBotflowBotDto.JobBotflowId);

            var job = await this.dbContext.Jobs.IncludeBots().FirstOrDefaultAsync(jobSpecification);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            // The edit stamps are set before the checks below; if a check throws, this call does
            // not save them.
            job.LastEdited = DateTimeOffset.UtcNow;

            job.EditedBy = jobBotflowHelper.GetFullname(username);

            if (updateBotflowBotDto.BotIds == null || !updateBotflowBotDto.BotIds.Any())
            {
                // No bots passed in in request, unassign all bots from job
                job.Bots.Clear();
                await this.dbContext.SaveChangesAsync();
                return;
            }

            if (licenseMetadataProvider.IsStandardEdition())
            {
                // Count() counts the raw ids, so on the standard edition [4, 4] has a count of 2
                // and throws even though it names only one bot.
                if (updateBotflowBotDto.BotIds.Count() != 1)
                {
                    throw new InvalidOperationException("Standard edition only allows one bot");
                }
            }

            // Duplicate ids collapse here, so [4, 4, 7] is validated and assigned as {4, 7}.
            var jobAssignedBots = updateBotflowBotDto.BotIds.ToHashSet();

            foreach (var botId in jobAssignedBots)
            {
                var botSpecification = new BotHasIdSpecification(botId);
                // Runs one query per requested bot, and the first missing or access-requested bot
                // throws before anything is saved.
                var bot = await this.dbContext.Bots.FirstOrDefaultAsync(botSpecification);

                if (bot is null)
                {
                    throw new NotFoundException("Bot does not exist");
                }

                if (bot.AccessRequested)
                {
                    throw new InvalidOperationException("Bot does not have access");
                }
            }

            // Get Ids of bot(s) already assigned to the job
            var existingBotIds = job.Bots.Select(x => x.BotId).ToHashSet();

            // Remove bots that don't exist in jobAssignedBots
            var botIdsToRemove = existingBotIds.Except(jobAssignedBots).ToHashSet();
            // Example: with existing {1, 2} and requested {2, 3}, bot 1 is removed, bot 3 is added
            // and bot 2's row stays untouched.
            job.Bots.RemoveAll(x => botIdsToRemove.Contains(x.BotId));

            // Add bots that aren't already assigned to the job
            var botIdsToAdd = jobAssignedBots.Except(existingBotIds).ToHashSet();
            job.Bots.AddRange(botIdsToAdd.Select(x => new BotJob { JobId = job.Id, BotId = x }));

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Sets the project's published flag and stamps LastPublished only when publishing. The
        /// license server is notified before the change is saved.
        /// </summary>
        public async Task PublishUnpublishJobBotflow(int jobBotflowId, bool isPublished, string username)
        {
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));

            var job = await this.GetJobById(jobBotflowId);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            // Validation runs only when publishing; unpublishing needs no validation.
            if (isPublished && !(await jobBotflowHelper.ValidateJobBotflow(job)))
            {
                throw new InvalidOperationException("JobBotflow cannot be published.");
            }

            var date = DateTimeOffset.UtcNow;
            job.Project.IsPublished = isPublished;
            job.LastEdited = date;
            job.EditedBy = jobBotflowHelper.GetFullname(username);

            if (isPublished)
            {
                job.Project.LastPublished = date;
            }

            // Send bots Published Flag to License server
            var licenseApiKey = licenseApiKeyProvider.GetAPIKey();

            var botflowPublishedData = new List<BotflowPublishedData>() { projectToPublishedDataMapper.Map(job.Project) };
            // Sent before SaveChangesAsync, so if the call throws, the published flag and edit
            // stamps are not saved.
            await licenseClient.SendBotflowsPublishedFlag(licenseApiKey, botflowPublishedData);

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Returns the input variables declared in the botflow content as DTOs, or an empty list
        /// when the helper returns null or nothing, after the existence and access checks.
        /// </summary>
        public async Task<List<FoxCentral.Domain.Dtos.InputVariableDto>> GetInputVariables(int jobBotflowId, string username)
        {
            var jobSpecification = new JobHasIdSpecification(jobBotflowId);

            var job = await this.dbContext.Jobs.Include(j => j.Project).ThenInclude(p => p.File).ThenInclude(f => f.Content)
                .FirstOrDefaultAsync(jobSpecification);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            bool userAllowed = await userService.IsUserAllowedToAccessBotflow(job, username);
            if (!userAllowed)
            {
                throw new BotflowPermissionException("User does not have access to the botflow.");
            }

            List<CVar>? inputVariables = jobBotflowHelper.GetCVarInputVariableList(job);

            if (inputVariables == null || inputVariables.Count == 0)
            {
                return new List<FoxCentral.Domain.Dtos.InputVariableDto>();
            }
            else
            {
                return inputVarMapper.Map(inputVariables);
            }
        }

        public async Task DeleteJobBotflowStartEvent(DeleteJobBotflowStartEventDto deleteJobBotflowStartEventDto, string username)
        {
            _ = deleteJobBotflowStartEventDto ?? throw new ArgumentNullException(nameof(deleteJobBotflowStartEventDto));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));

            var job = await this.GetJobById(deleteJobBotflowStartEventDto.JobBotflowId);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            // Counts the schedules plus one if manual start is allowed. Example: two schedules
            // with manual start give 3, so any one event can be removed; one schedule without
            // manual start gives 1, and the call throws.
            int eventCount = job.Schedules.Count + (job.AllowManualStart ? 1 : 0);

            if (eventCount < 2)
            {
                throw new InvalidOperationException("Cannot remove last start event");
            }

            switch (deleteJobBotflowStartEventDto.StartEventType)
            {
                case Domain.StartEventType.Manual:
                    job.AllowManualStart = false;
                    break;

                case Domain.StartEventType.Schedule:
                    // Find looks only in the schedules loaded with this job, so a schedule id that
                    // belongs to another job gives NotFoundException.
                    var scheduleBotflow = job.Schedules.Find(s => s.Id == deleteJobBotflowStartEventDto.StartEventId);
                    if (scheduleBotflow is null)
                    {
                        throw new NotFoundException("Schedule does not exist");
                    }

                    this.dbContext.Schedules.Remove(scheduleBotflow);
                    break;

                default:
                    // Any other StartEventType, such as a file start event, is rejected.
                    throw new InvalidOperationException("File start events cannot be deleted");
            }

            job.LastEdited = DateTimeOffset.UtcNow;

            job.EditedBy = jobBotflowHelper.GetFullname(username);

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Adds a schedule to a job unless the botflow declares input variables. The mapped
        /// schedule is returned after the save.
        /// </summary>
        public async Task<ScheduleDto> AddScheduleEvent(ScheduleDto scheduleDto, int jobBotflowId, string username)
        {
            _ = scheduleDto ?? throw new ArgumentNullException(nameof(scheduleDto));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));


            var job = await this.GetJobById(jobBotflowId);

            if (job == null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            // Check for input variables before creating the schedule object
            bool hasInputVariables = job.Project?.File?.Content?.HasInputVariables != false;
            // Only an explicit false in HasInputVariables skips reading the variables; true, null,
            // or a missing project, file or content all fall through to the helper.
            if (hasInputVariables)
            {
                var cvarInputVariableList = jobBotflowHelper.GetCVarInputVariableList(job);
                if (cvarInputVariableList != null && cvarInputVariableList.Count > 0)
                {
                    throw new InvalidOperationException("Cannot schedule event for job with input variables");
                }
            }

            job.EditedBy = jobBotflowHelper.GetFullname(username);
            job.LastEdited = DateTimeOffset.UtcNow;

            // After the helper builds the schedule from the DTO, Job and JobId are set so the new
            // schedule is attached to this tracked job.
            var schedule = scheduleHelper.CreateSchedule(scheduleDto, jobBotflowId);
            schedule.Job = job;
            schedule.JobId = job.Id;

            await this.dbContext.Schedules.AddAsync(schedule);
            await this.dbContext.SaveChangesAsync();

            return scheduleToScheduleDtoMapper.Map(schedule);
        }

        /// <summary>
        /// Updates an existing schedule from the DTO. The schedule is found by scheduleDto.Id
        /// alone, while the job loaded by jobBotflowId receives the edit stamps.
        /// </summary>
        public async Task<ScheduleDto> UpdateScheduleEvent(ScheduleDto scheduleDto, int jobBotflowId, string username)
        {
            _ = scheduleDto ?? throw new ArgumentNullException(nameof(scheduleDto));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));

            // IsConfigured is set to false on the caller's own DTO object before it is applied, so
            // the caller sees the change too.
            scheduleDto.IsConfigured = false;

            var job = await this.GetJobById(jobBotflowId);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            var scheduleSpecification = new ScheduleHasIdSpecification(scheduleDto.Id);
            var targetSchedule = await this.dbContext.Schedules
                .FirstOrDefaultAsync(scheduleSpecification);

            if (targetSchedule is null)
            {
                throw new NotFoundException("Schedule does not exist");
            }

            // The object returned by the helper replaces targetSchedule, and Update marks that
            // object as modified for the save below.
            targetSchedule = scheduleHelper.UpdateSchedule(targetSchedule, scheduleDto);

            this.dbContext.Update(targetSchedule);
            job.EditedBy = jobBotflowHelper.GetFullname(username);
            job.LastEdited = DateTimeOffset.UtcNow;
            await this.dbContext.SaveChangesAsync();

            return scheduleToScheduleDtoMapper.Map(targetSchedule);
        }

        /// <summary>
        /// Turns manual start on. Manual start is turned off only through
        /// DeleteJobBotflowStartEvent with the Manual type.
        /// </summary>
        public async Task<JobBotflowDetailDto> UpdateManualStart(int jobBotflowId, string username)
        {
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));

            var job = await this.GetJobById(jobBotflowId);
            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            job.AllowManualStart = true;

            job.EditedBy = jobBotflowHelper.GetFullname(username);
            job.LastEdited = DateTimeOffset.UtcNow;
            await this.dbContext.SaveChangesAsync();

            return jobToJobBotflowDetailMapper.Map(job);
        }

        /// <summary>
        /// Removes dataset settings from jobs and unpublishes the jobs it changes. With
        /// isRazorDataset true, the jobs matched by JobHasDatasetSpecification lose DataSetId, Data
        /// and ParallelJob. Otherwise every job, deleted ones included, is loaded with its file
        /// content and the helper decides which contents held a dataset.
        /// </summary>
        public async Task RemoveDatasetFromJobBotflows(bool isRazorDataset)
        {
            if (isRazorDataset)
            {
                var jobsWithRazorDataset = await this.dbContext.Jobs.Include(j => j.Project)
                    .Where(new JobHasDatasetSpecification(isRazorDataset)).ToListAsync();
                foreach (var job in jobsWithRazorDataset)
                {
                    // default sets each of these to its type's default value: null or zero.
                    job.DataSetId = default;
                    job.Data = default;
                    job.ParallelJob = false;

                    if (job.Project != null)
                    {
                        job.Project.IsPublished = false;
                    }
                }
            }
            else
            {
                var jobs = await this.dbContext.Jobs.Include(j => j.Project)
                        .ThenInclude(p => p.File)
                        .ThenInclude(f => f.Content)
                        .ToListAsync();

                foreach (var job in jobs)
                {
                    // Only jobs the helper reports as changed lose DatasetFilePath and are
                    // unpublished. The content entity was loaded, so any change the helper makes
                    // to it is saved below.
                    if (jobBotflowHelper.TryRemoveDatasetFromBotflowContent(job))
                    {
                        job.DatasetFilePath = null;
                        job.Project.IsPublished = false;
                    }
                }
            }
            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Turns machine assignments into bot assignments: for each job with a machine assigned,
        /// every enabled bot on that machine name is linked, then the machine rows are cleared. A
        /// second pass unpublishes every job that is left without an enabled bot.
        /// </summary>
        public async Task RemoveBotMachineFromJobBotflows()
        {
            var jobsWithBots = await this.dbContext.JobsWithBots
                .Include(j => j.Project)
                .Where(new JobHasBotMachineAssignedSpecification()).ToListAsync();

            foreach (var job in jobsWithBots)
            {
                foreach (var botJob in job.BotMachines)
                {
                    // Runs one query per machine row; disabled bots are not linked.
                    var botMachineNames = new List<string> { botJob.MachineName };
                    var bots = await this.dbContext.Bots
                        .Where(new BotHasMachineNameSpecification(botMachineNames))
                        .Where(bot => bot.Enabled).ToListAsync();

                    foreach (var bot in bots)
                    {
                        // Bots that are already linked are skipped, so two machine rows that
                        // resolve to the same bot add it only once.
                        if (!job.Bots.Exists(b => b.BotId == bot.Id))
                        {
                            job.Bots.Add(new BotJob() { JobId = job.Id, BotId = bot.Id, Bot = bot, Job = job });
                        }
                    }
                }
                // Saved rows have Id > 0, so this removes the job's machine rows after their bots
                // have been copied.
                job.BotMachines.RemoveAll(b => b.Id > 0);
            }
            // Saved before the second pass so the reload below sees the new bot assignments.
            await this.dbContext.SaveChangesAsync();

            // Remove back publish prop from all the jobs where no bots are assigned 
            var jobsPostUpdate = await this.dbContext.JobsWithBots.Include(j => j.Project).ToListAsync();
            foreach (var jobPost in jobsPostUpdate)
            {
                // A bot counts only when it is loaded and enabled, so a job whose bots are all
                // disabled is unpublished as well.
                int botCount = jobPost.Bots.Where(b => b.Bot != null && b.Bot.Enabled).Count();
                if (botCount <= 0)
                {
                    if (jobPost.Project != null)
                    {
                        jobPost.Project.IsPublished = false;
                    }
                }
            }
            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Creates an unpublished job for each non-deleted project that no non-deleted job points
        /// to, naming the job after the project's file.
        /// </summary>
        public async Task CreateJobForUnattachedBotflows()
        {
            // Filter out the projects from Project table for which the job is not created
            var visibleJobs = this.dbContext.Jobs.Where(new JobIsNotDeletedSpecification()).Select(x => x.ProjectId).ToHashSet();
            // ToHashSet on the line above ran the job query synchronously; its project ids are
            // then given to the project specification.
            var jobSpecification = new ProjectHasNoAssociatedJobSpecification(visibleJobs);
            var projects = await dbContext.Projects
                .Include(p => p.File)
                .Where(jobSpecification)
                .Where(new ProjectNotDeletedSpecification())
                .ToListAsync();

            foreach (var project in projects)
            {
                project.IsPublished = false;
                // An empty username is passed to GetFullname for EditedBy and an empty description
                // is stored; CreatedDate and CreatedBy are left unset.
                var newJob = await CreateJob("", project.File.FileName, "", project.Id);
                await dbContext.Jobs.AddAsync(newJob);
            }

           // All of the new jobs and unpublished projects are saved in one call.
           await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Empties the Schedules table for every job in a single statement. TRUNCATE bypasses the
        /// change tracker, so Schedule entities already tracked by this context are not updated.
        /// </summary>
        public async Task RemoveSchedules()
        {
            // On PostgreSQL its own form stands beside the T-SQL.
            await this.dbContext.Database.ExecuteSqlRawAsync(this.dbContext.Database.IsNpgsql() ? "TRUNCATE TABLE \"Schedules\"" : "TRUNCATE TABLE [Schedules]");
        }

        /// <summary>
        /// Unpublishes the project of every job from JobsWithBots and, when the flag is set,
        /// reduces each job to at most one bot.
        /// </summary>
        public async Task UnpublishJobBotflowsAndEnsureOnlyOneBotAssigned(bool ensureOnlyOneBotAssigned)
        {
            var jobsWithBots = await this.dbContext.JobsWithBots.Include(j => j.Project).ToListAsync();

            foreach (var job in jobsWithBots)
            {
                if (job.Project != null)
                {
                    job.Project.IsPublished = false;
                }
                if (ensureOnlyOneBotAssigned)
                {
                    EnsureOnlyOneBotAssignedToJobBotflow(job);
                }
            }

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Works like the method above, except that only jobs without manual start are unpublished;
        /// the bot reduction still applies to every job.
        /// </summary>
        public async Task UnpublishJobBotflowsThatHaveNoManualStartAndEnsureOnlyOneBotAssigned(bool ensureOnlyOneBotAssigned)
        {
            var jobsWithBots = await this.dbContext.JobsWithBots.Include(j => j.Project).ToListAsync();

            foreach (var job in jobsWithBots)
            {
                if (!job.AllowManualStart)
                {
                    if (job.Project != null)
                    {
                        job.Project.IsPublished = false;
                    }
                }

                if (ensureOnlyOneBotAssigned)
                {
                    EnsureOnlyOneBotAssignedToJobBotflow(job);
                }
            }

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Returns true when at least one job still has CreatedInRazorAndNeedsToBeUpdated set.
        /// </summary>
        public async Task<bool> DoJobBotflowsNeedToBeUpdatedForRazorUpgrade()
        {
            var jobsThatNeedToBeUpdateCount = await this.dbContext.Jobs
                .Where(new JobCreatedInRazorAndNeedToBeUpdatedSpecification(true)).CountAsync();

            return jobsThatNeedToBeUpdateCount > 0;
        }

        /// <summary>
        /// Loads every job, deleted ones included, and clears the flag on each in one save.
        /// </summary>
        public async Task MarkAllJobBotflowAsUpdatedAfterRazorUpgrade()
        {
            var jobs = await this.dbContext.Jobs.ToListAsync();

            foreach (var job in jobs)
            {
                job.CreatedInRazorAndNeedsToBeUpdated = false;
            }

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Virtual. Ids of zero or less throw ArgumentOutOfRangeException before the tracker is
        /// asked.
        /// </summary>
        public virtual List<int> GetRunningInstances(int jobBotflowId)
        {
            if (jobBotflowId <= 0)
            {
                throw new ArgumentOutOfRangeException(nameof(jobBotflowId));
            }

            return workTracker.GetActiveInstancesForJob(jobBotflowId);
        }

        /// <summary>
        /// Stores a new dataset path and then validates it. Validation runs after SaveChangesAsync,
        /// so a path that fails validation is already stored when the caller receives
        /// InvalidOperationException with the helper's message.
        /// </summary>
        public async Task UpdateJobBotflowDatasetFilePath(UpdateDatasetFilePathDto updateDatasetFilePathDto, string username)
        {
            _ = updateDatasetFilePathDto ?? throw new ArgumentNullException(nameof(updateDatasetFilePathDto));

            var jobSpecification = new JobHasIdSpecification(updateDatasetFilePathDto.JobBotflowId);
            var job = await this.dbContext.Jobs.Include(j => j.Project)
                .ThenInclude(p => p.File)
                .ThenInclude(f => f.Content)
                .FirstOrDefaultAsync(jobSpecification);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            bool userAllowed = await userService.IsUserAllowedToAccessBotflow(job, username);
            if (!userAllowed)
            {
                throw new BotflowPermissionException("User does not have access to the botflow.");
            }

            job.DatasetFilePath = updateDatasetFilePathDto.DatasetFilePath;

            job.EditedBy = jobBotflowHelper.GetFullname(username);
            job.LastEdited = DateTimeOffset.UtcNow;

            await this.dbContext.SaveChangesAsync();

            // ValidateDataset returns the reason through its out parameter, and that reason
            // becomes the exception message.
            if (!jobBotflowHelper.ValidateDataset(job, out string datasetError))
            {
                throw new InvalidOperationException(datasetError);
            }
        }

        /// <summary>
        /// Returns an empty error unless the job is published, has a dataset path and the helper
        /// cannot find that file, in which case the error reads "Error with configuration".
        /// </summary>
        public async Task<BotflowWithErrorDto> CheckBotflowForError(int jobBotflowId)
        {
            string error = string.Empty;
            Job? job = await this.GetJobById(jobBotflowId);

            if (job is null)
            {
                throw new NotFoundException("JobBotflow does not exist");
            }

            // The published flag is checked first, so unpublished jobs and jobs without a path
            // never reach the file check.
            if (job.Project.IsPublished && !string.IsNullOrWhiteSpace(job.DatasetFilePath) && !jobBotflowHelper.ValidateDatasetFileExists(job))
            {
                error = "Error with configuration";
            }

            return new BotflowWithErrorDto { JobBotflowId = jobBotflowId, BotflowError = error };

        }

        /// <summary>
        /// Clears the job's bots and adds back a new BotJob for the first enabled bot in list
        /// order; a job with no enabled bot ends with none. Example: bots [disabled 5, enabled 8,
        /// enabled 9] leave only bot 8.
        /// </summary>
        private void EnsureOnlyOneBotAssignedToJobBotflow(Job jobWithBot)
        {
            // The list is copied first because RemoveAll on the next line empties the list that
            // the search reads from.
            var originalBots = jobWithBot.Bots.ToList();
            jobWithBot.Bots.RemoveAll(b => b.BotId > 0);

            // only assign first enabled bot
            var botJob = originalBots.FirstOrDefault(b => b.Bot != null && b.Bot.Enabled);

            if (botJob is not null)
            {
                jobWithBot.Bots.Add(new BotJob() { JobId = jobWithBot.Id, BotId = botJob.Bot.Id, Bot = botJob.Bot, Job = jobWithBot });
            }
        }

        /// <summary>
        /// Fills in LastPublished for published, non-deleted jobs whose project has none, copying
        /// the job's LastEdited value.
        /// </summary>
        public async Task SetBotflowsLastPublished()
        {
            var projectsForBotflowToUpdate = await this.dbContext.Jobs.Include(job => job.Project)
                .Where(new JobIsNotDeletedSpecification())
                .Where(new JobHasPublishedBotflowSpecification(shouldHavePublished: true))
                .Where(new JobHasNoLastPublishedSpecification())
                .ToListAsync();

            foreach (var job in projectsForBotflowToUpdate)
            {
                job.Project.LastPublished = job.LastEdited;
            }

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Sets the two all-role flags and replaces the explicit user list by comparing it with the
        /// current links, after checking the total against PermissionSetLimit and checking that
        /// each user exists. A null or empty user list clears the explicit users without the limit
        /// check.
        /// </summary>
        public async Task AssignUsersToJobBotflow(JobBotflowUserPermissionDto jobBotflowUserPermissionDto, string username)
        {
            _ = jobBotflowUserPermissionDto ?? throw new ArgumentNullException(nameof(jobBotflowUserPermissionDto));
            if (string.IsNullOrWhiteSpace(username))
                throw new ArgumentNullException(nameof(username));

            var jobSpecification = new JobHasIdSpecification(jobBotflowUserPermissionDto.JobBotflowId);

            var job = await dbContext.Jobs
                .Include(jb => jb.JobBotflowUsers)
                .FirstOrDefaultAsync(jobSpecification);

            if (job is null)
            {
                throw new NotFoundException("Botflow does not exist.");
            }

            job.AllDesignersAllowed = jobBotflowUserPermissionDto.AllDesignersAllowed;
            job.AllParticipantsAllowed = jobBotflowUserPermissionDto.AllParticipantsAllowed;
            job.LastEdited = DateTimeOffset.UtcNow;
            job.EditedBy = jobBotflowHelper.GetFullname(username);

            // With no user ids, the flags and edit stamps set above are still saved before the
            // method returns.
            if (jobBotflowUserPermissionDto.UserIds == null || jobBotflowUserPermissionDto.UserIds.Count() == 0)
            {
                job.JobBotflowUsers.Clear();
                await this.dbContext.SaveChangesAsync();
                return;
            }

            var jobBotflowAssignedUserIds = jobBotflowUserPermissionDto.UserIds.ToHashSet();

            // Example: users {3, 5} with both flags set count 4, which throws when
            // PermissionSetLimit is 3.
            var permissionCount = jobBotflowAssignedUserIds.Count;

            if (jobBotflowUserPermissionDto.AllDesignersAllowed)
            {
                permissionCount += 1;
            }
            if (jobBotflowUserPermissionDto.AllParticipantsAllowed)
            {
                permissionCount += 1;
            }

            if (permissionCount > botflowPermissionSettings.PermissionSetLimit)
            {
                throw new BotflowPermissionException($"Only {botflowPermissionSettings.PermissionSetLimit} user(s) are allowed to be assign to a botflow.");
            }

            // Looks up one user at a time, and the first unknown id throws before anything is
            // saved.
            foreach (var userId in jobBotflowAssignedUserIds)
            {
                var user = await userService.GetUserById(userId);

                if (user is null)
                {
                    throw new BotflowPermissionException("User does not exist.");
                }
            }

            // Get Ids of user(s) already assigned to the job
            var existingJobBotflowUsers = job.JobBotflowUsers.Select(x => x.UserId).ToHashSet();

            // Remove users that don't exist in jobAssignedUsers
            var userIdsToRemove = existingJobBotflowUsers.Except(jobBotflowAssignedUserIds).ToHashSet();
            // Example: with existing links {2, 6} and requested {6, 9}, user 2 is removed, user 9
            // is added and user 6 stays.
            job.JobBotflowUsers.RemoveAll(x => userIdsToRemove.Contains(x.UserId));

            // Add users that aren't already assigned to the job
            var userIdsToAdd = jobBotflowAssignedUserIds.Except(existingJobBotflowUsers).ToHashSet();

            job.JobBotflowUsers.AddRange(userIdsToAdd.Select(x => new JobBotflowUser { JobId = job.Id, UserId = x }));

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Returns the job's permission flags, the explicitly assigned users, and all designers and
        /// participants to choose from. Assigned users are looked up in the full list from
        /// GetUsers, so an assigned id missing from that list is left out.
        /// </summary>
        public async Task<JobBotflowUserPermissionDetailDto> GetBotflowPermissionInfo(int jobBotflowId)
        {
            var jobSpecification = new JobHasIdSpecification(jobBotflowId);

            var jobBotflow = await dbContext.Jobs.Include(jb => jb.JobBotflowUsers)
                .ThenInclude(ju => ju.User)
                .FirstOrDefaultAsync(jobSpecification);

            if (jobBotflow is null)
            {
                throw new NotFoundException("Botflow does not exist.");
            }

            List<FullUserViewModel> users = await userService.GetUsers();

            var allUserIdsThatHaveAccessToJobBotflow = jobBotflow.JobBotflowUsers.Select(ju => ju.UserId).ToList();

            List<FullUserViewModel> userIdsAssignedToJob = new List<FullUserViewModel>();

            foreach (var userId in allUserIdsThatHaveAccessToJobBotflow)
            {
                // Searches the full user list once per assigned id, so the result keeps the order
                // of the job's links.
                FullUserViewModel? user = users.Find(u => u.Id == userId);
                if (user is not null)
                {
                    userIdsAssignedToJob.Add(user);
                }
            }

            return new JobBotflowUserPermissionDetailDto
            {
                JobBotflowId = jobBotflowId,
                AllDesignersAllowed = jobBotflow.AllDesignersAllowed,
                AllParticipantsAllowed = jobBotflow.AllParticipantsAllowed,
                AssignedUsers = userIdsAssignedToJob,
                DesignerUsers = users.Where(u => u.Role == FoxCentral.Domain.UserRole.Designer).ToList(),
                ParticipantUsers = users.Where(u => u.Role == FoxCentral.Domain.UserRole.Participant).ToList()
            };
        }
        /// <summary>
        /// Loads a job with its project and schedules but no file data, or returns null when no job
        /// has the id. An ArgumentOutOfRangeException from the specification's constructor is
        /// reported as NotFoundException.
        /// </summary>
        private async Task<Job?> GetJob(int jobId)
        {
            JobHasIdSpecification? jobSpecification;
            try
            {
                jobSpecification = new JobHasIdSpecification(jobId);
            }
            catch (ArgumentOutOfRangeException)
            {
                throw new NotFoundException("Job Id is out of range.");
            }

            var job = await this.dbContext.Jobs.Include(j => j.Project)
                .Include(j => j.Schedules)
                .FirstOrDefaultAsync(jobSpecification);
            return job;
        }

        /// <summary>
        /// Sends the name data of every non-deleted job to the license server in one call, whatever
        /// each job's NameUpdated flag is.
        /// </summary>
        public async Task UpdateNamesThatNeedToBeUpdated()
        {
            var botflowsUpdateNameData = await this.dbContext.Jobs.Include(j => j.Project)
                .Where(new JobIsNotDeletedSpecification())
                .Select(job => jobToUpdateNameDataMapper.Map(job))
                .ToListAsync();

            var licenseApiKey = licenseApiKeyProvider.GetAPIKey();

            await this.licenseClient.SendBotflowUpdateName(licenseApiKey, botflowsUpdateNameData);
        }

        /// <summary>
        /// Sends the deleted-state data of every non-deleted job in one call; jobs that are already
        /// soft-deleted are not included.
        /// </summary>
        public async Task UpdateDeletedBotflows()
        {
            var botflowsUpdateDeletedData = await this.dbContext.Jobs.Include(j => j.Project)
                .Where(new JobIsNotDeletedSpecification())
                .Select(job => jobToUpdateDeletedDataMapper.Map(job))
                .ToListAsync();

            var licenseApiKey = licenseApiKeyProvider.GetAPIKey();

            await this.licenseClient.SendUpdateBotflowsDeleted(licenseApiKey, botflowsUpdateDeletedData);
        }

        /// <summary>
        /// Fills in a blank TimeZoneId on any schedule with the local time zone id of the machine
        /// running this code, so the stored value depends on that machine.
        /// </summary>
        public async Task UpdateSchedulesWithDefaultTimeZone()
        {
            var allJobsWithSchedules = await this.dbContext.Jobs.Include(j => j.Schedules).ToListAsync();

            foreach (var job in allJobsWithSchedules)
            {
                foreach (var schedule in job.Schedules)
                {
                    if (string.IsNullOrWhiteSpace(schedule.TimeZoneId))
                    {
                        schedule.TimeZoneId = TimeZoneInfo.Local.Id;
                    }
                }
            }

            await this.dbContext.SaveChangesAsync();
        }

        /// <summary>
        /// Builds metadata for each non-deleted job through the helper, with file content loaded
        /// for it; BotflowCount is the length of the resulting list.
        /// </summary>
        public async Task<BotflowMetadataResultDto> GetBotflowsWithMetadata()
        {
            var botflows = await this.dbContext.Jobs.Include(job => job.Project).ThenInclude(p => p.File).ThenInclude(f => f.Content)
                .Where(new JobIsNotDeletedSpecification()).ToListAsync();

            var botflowMetadata = new List<BotflowMetadataDto>();

            foreach (var botflow in botflows)
            {
                botflowMetadata.Add(jobBotflowHelper.GetBotflowMetadata(botflow));
            }

            return new BotflowMetadataResultDto { BotflowCount = botflowMetadata.Count, Botflows = botflowMetadata };
        }

        /// <summary>
        /// Sets AllowMultipleBotflowInstances on the job's project. An unknown BotflowId throws
        /// KeyNotFoundException, and the catch block rethrows exceptions unchanged.
        /// </summary>
        public async Task UpdateAllowConcurrentInstancesAsync(UpdateBotflowConcurrentInstancesViewModel updateBotflowConcurrentInstances)
        {
            try
            {
                var job = await dbContext.Jobs
                    .Include(j => j.Project)
                    .IncludeBots()
                    .Include(j => j.Schedules)
                    .Where(x => x.Id == updateBotflowConcurrentInstances.BotflowId).FirstOrDefaultAsync();

                if (job is null)
                {
                    throw new KeyNotFoundException($"JobBotflow record with BotflowId {updateBotflowConcurrentInstances.BotflowId} not found.");
                }

                // The value is assigned only when it differs, so an unchanged value leaves the
                // entity unmodified and the save writes nothing for it.
                if (job.Project.AllowMultipleBotflowInstances != updateBotflowConcurrentInstances.AllowConcurrentInstances)
                {
                    job.Project.AllowMultipleBotflowInstances = updateBotflowConcurrentInstances.AllowConcurrentInstances;
                }

                await dbContext.SaveChangesAsync();
            }
            catch (Exception)
            {
                throw;
            }
        }
    }
}
