/*
 * Manages the saved versions of a project's content: listing them, reading one, saving a new one,
 * deleting, restoring and reporting counts against a configurable limit. Each method works through
 * the same injected context, and a version counts as current when its ContentId equals the
 * ContentId of its project's file. Saving a new version can first hard-delete the oldest
 * non-current versions when a cap is enforced. Deleting marks one of a project's five newest
 * versions as soft-deleted, while older ones are removed outright. A helper holds soft-deleted
 * versions to five per project by queuing the oldest for removal, which the caller's save then
 * persists.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using Microsoft.AspNetCore.Mvc;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Storage;

namespace FoxCentral.Web.Services
{
    public class BotflowVersionService : IBotflowVersionService
    {
        /// <summary>
        /// Shared by every method; because EnforceSoftDeletedCapAsync only queues removals on this
        /// context's change tracker, they reach the database only when a later SaveChangesAsync on
        /// the same instance runs, as DeleteVersion does.
        /// </summary>
        private readonly FoxCentralContext dbContext;
        private readonly ILogger<BotflowVersionService> logger;

        /// <summary>
        /// Fails at construction instead of on first use when either dependency is missing.
        /// </summary>
        public BotflowVersionService(
            FoxCentralContext dbContext,
            ILogger<BotflowVersionService> logger)
        {
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
            this.logger = logger ?? throw new ArgumentNullException(nameof(logger));
        }

        /// <summary>
        /// Resolves the job to its project, then lists that project's non-deleted versions newest
        /// first; IsDeleted is therefore false on every row returned.
        /// </summary>
        public async Task<List<BotflowVersionViewModel>> GetVersionsByBotflowId(int botflowId)
        {
            // One query fetches both the project id and the content id of the project's file, so
            // the current-version flag needs no second lookup.
            var projectInfo = await dbContext.Jobs
                .Where(j => j.Id == botflowId)
                .Select(j => new { ProjectId = j.Project.Id, CurrentContentId = j.Project.File.ContentId })
                .FirstOrDefaultAsync();

            // A job with no project row is reported as not found as well, not only an unknown job
            // id.
            if (projectInfo == null || projectInfo.ProjectId == 0)
            {
                throw new NotFoundException($"No project found for botflow/job ID {botflowId}.");
            }

            // IsCurrentVersion is computed inside the query by comparing each version's ContentId
            // with the file's ContentId read above.
            return await dbContext.BotflowVersions
                .Where(v => v.ProjectId == projectInfo.ProjectId && !v.IsDeleted)
                .OrderByDescending(v => v.CreatedDate)
                .Select(v => new BotflowVersionViewModel
                {
                    Id = v.Id,
                    ProjectId = v.ProjectId,
                    ContentId = v.ContentId,
                    VersionNumber = v.VersionNumber,
                    BasedOnVersionId = v.BasedOnVersionId,
                    VersionComment = v.VersionComment,
                    CreatedBy = v.CreatedBy,
                    CreatedDate = v.CreatedDate,
                    IsCurrentVersion = v.ContentId == projectInfo.CurrentContentId,
                    IsDeleted = v.IsDeleted,
                    DeletedOn = v.DeletedOn
                })
                .ToListAsync();
        }

        /// <summary>
        /// Same listing as GetVersionsByBotflowId but keyed directly by project; no existence check
        /// is made, so an unknown id raises no error and yields just the versions whose ProjectId
        /// matches it.
        /// </summary>
        public async Task<List<BotflowVersionViewModel>> GetVersionsByProjectId(int projectId)
        {
            // FirstOrDefaultAsync returns the type's default when the project is missing, so no
            // version is flagged current in that case.
            var currentContentId = await dbContext.Projects
                .Where(p => p.Id == projectId)
                .Select(p => p.File.ContentId)
                .FirstOrDefaultAsync();

            return await dbContext.BotflowVersions
                .Where(v => v.ProjectId == projectId && !v.IsDeleted)
                .OrderByDescending(v => v.CreatedDate)
                .Select(v => new BotflowVersionViewModel
                {
                    Id = v.Id,
                    ProjectId = v.ProjectId,
                    ContentId = v.ContentId,
                    VersionNumber = v.VersionNumber,
                    BasedOnVersionId = v.BasedOnVersionId,
                    VersionComment = v.VersionComment,
                    CreatedBy = v.CreatedBy,
                    CreatedDate = v.CreatedDate,
                    IsCurrentVersion = v.ContentId == currentContentId,
                    IsDeleted = v.IsDeleted,
                    DeletedOn = v.DeletedOn
                })
                .ToListAsync();
        }

        /// <summary>
        /// Deletes a version inside one transaction: incoming BasedOnVersionId links are cleared
        /// first, then the version is soft-deleted if it is among its project's five newest by
        /// CreatedDate, otherwise removed.
        /// </summary>
        public async Task DeleteVersion(int versionId)
        {
            // Runs the transaction through the context's execution strategy so that, when a
            // retrying strategy is configured, a retry replays the whole block including
            // BeginTransactionAsync.
            var strategy = dbContext.Database.CreateExecutionStrategy();

            await strategy.ExecuteAsync(async () =>
            {
                // Disposing the transaction without a commit rolls it back, so any exception below
                // undoes the link clearing and the cap removals.
                await using var tx = await dbContext.Database.BeginTransactionAsync();

                // Load target with tracking
                var version = await dbContext.BotflowVersions
                    .AsTracking()
                    .Where(v => v.Id == versionId)
                    .Select(v => new
                    {
                        Entity = v,
                        v.Id,
                        v.ProjectId,
                        v.ContentId,
                        v.BasedOnVersionId,
                        v.CreatedDate,
                        v.IsDeleted,
                        v.VersionNumber
                    })
                    .FirstOrDefaultAsync();

                // Soft-deleted versions are found too, so deleting one again re-marks it and
                // refreshes DeletedOn.
                if (version == null)
                    throw new NotFoundException($"Botflow version with ID {versionId} was not found.");

                // ONLY clear incoming refs if any exist (prevents unnecessary store write)
                var dependents = await dbContext.BotflowVersions
                    .Where(v => v.BasedOnVersionId == versionId)
                    .ToListAsync();

                // Links are cleared for both soft and hard deletes, so versions based on a
                // soft-deleted version lose that link even though it can still be restored.
                if (dependents.Count > 0)
                {
                    foreach (var dep in dependents)
                        dep.BasedOnVersionId = null;

                    // This save happens inside the transaction, so later failure still rolls the
                    // cleared links back.
                    await dbContext.SaveChangesAsync();
                }

                // Now proceed: is this a soft or hard delete?
                var last5Ids = await dbContext.BotflowVersions
                    .Where(v => v.ProjectId == version.Entity.ProjectId)
                    .OrderByDescending(v => v.CreatedDate)
                    .Take(5)
                    .Select(v => v.Id)
                    .ToListAsync();

                // The newest-five window includes soft-deleted rows. Example: versions created at
                // t1..t7 give the window t7..t3; deleting t3 is a soft delete, deleting t2 a hard
                // delete.
                bool isSoftDelete = last5Ids.Contains(versionId);

                if (isSoftDelete)
                {
                    // Runs before marking the target, with the target excluded, so the target is
                    // never the one chosen for pruning.
                    await EnforceSoftDeletedCapAsync(version.Entity.ProjectId, versionId);

                    version.Entity.IsDeleted = true;
                    version.Entity.DeletedOn = DateTime.UtcNow;

                    logger.LogInformation("Soft-deleted Botflow version {VersionId} for project {ProjectId}.",
                        versionId, version.Entity.ProjectId);

                    // This one save persists the soft-delete flag together with the version and
                    // FileContent removals queued by EnforceSoftDeletedCapAsync.
                    await dbContext.SaveChangesAsync();
                    await tx.CommitAsync();
                }
                else
                {
                    // A hard delete removes only the version row; its FileContent row is left in
                    // place.
                    dbContext.BotflowVersions.Remove(version.Entity);

                    // Try-catch for enhanced logging: if write fails despite clearing (e.g., race), log FK details
                    try
                    {
                        await dbContext.SaveChangesAsync();
                    }
                    catch (DbUpdateException ex)
                    {
                        // The message reports how many dependents were cleared before the attempt,
                        // to help diagnose a reference added in between.
                        var errorMsg = $"Delete failed for BotflowVersion {versionId} (project {version.Entity.ProjectId}). " +
                                       $"Likely due to remaining self-ref FK dependents. Checked {dependents.Count} pre-delete.";
                        logger.LogError(ex, errorMsg);
                        // Rethrowing leaves the transaction uncommitted, so its disposal rolls
                        // back the earlier link clearing.
                        throw new InvalidOperationException(errorMsg, ex);
                    }

                    await tx.CommitAsync();
                }
            });
        }
        /// <summary>
        /// Keeps at most five soft-deleted versions per project by queuing the one with the lowest
        /// VersionNumber for removal, together with its FileContent; only one is removed per call,
        /// so a project already holding more stays above five.
        /// </summary>
        public async Task EnforceSoftDeletedCapAsync(int projectId, int? excludeVersionId = null)
        {
            // Load current soft-deleted versions (tracked)
            var softDeleted = await dbContext.BotflowVersions.AsTracking()
                .Where(v => v.ProjectId == projectId && v.IsDeleted)
                .OrderBy(v => v.VersionNumber)
                .Select(v => new { v.Id, v.VersionNumber, v.ContentId })
                .ToListAsync();

            // Leaves out the version about to be soft-deleted, so it neither counts toward the cap
            // nor can be chosen as the oldest.
            if (excludeVersionId.HasValue)
                softDeleted = softDeleted.Where(d => d.Id != excludeVersionId.Value).ToList();

            // Example: five already soft-deleted plus one being deleted gives Count 5, so the
            // oldest is queued and five remain after the caller saves.
            if (softDeleted.Count >= 5)
            {
                // The list is ordered by VersionNumber, so First is the lowest-numbered
                // soft-deleted version.
                var oldest = softDeleted.First();

                // The projection above yields only scalar values, so the entity is loaded
                // separately here to be tracked and removed.
                var ver = await dbContext.BotflowVersions.FirstOrDefaultAsync(v => v.Id == oldest.Id);

                // Clear incoming refs to oldest (avoids FK conflict)
                var incoming = await dbContext.BotflowVersions
                    .Where(v => v.BasedOnVersionId == oldest.Id)
                    .ToListAsync();
                if (incoming.Count > 0)
                {
                    foreach (var inc in incoming)
                        inc.BasedOnVersionId = null;

                    // Unlike the removals below, these cleared links are saved immediately; inside
                    // DeleteVersion they are still covered by its transaction.
                    await dbContext.SaveChangesAsync();
                }

                // Removal is queued only; nothing is deleted until the caller calls
                // SaveChangesAsync.
                if (ver != null)
                    dbContext.BotflowVersions.Remove(ver);

                // Remove the associated FileContent
                if (oldest.ContentId > 0)
                {
                    var content = await dbContext.FileContent
                        .FirstOrDefaultAsync(f => f.Id == oldest.ContentId);
                    // A ContentId of zero or less is treated as having no content row to remove.
                    if (content != null)
                        dbContext.FileContent.Remove(content);
                }

                // The removals are saved by the caller
            }
        }

        /// <summary>
        /// Returns a single version whether or not it is soft-deleted, with IsCurrentVersion worked
        /// out against its project's file.
        /// </summary>
        public async Task<BotflowVersionViewModel> GetVersionById(int versionId)
        {
            // FindAsync returns an entity already tracked by this context before querying the
            // database.
            var version = await dbContext.BotflowVersions.FindAsync(versionId);

            if (version == null)
            {
                logger.LogWarning("Requested version {VersionId} not found", versionId);
                throw new NotFoundException($"Botflow version with ID {versionId} was not found.");
            }

            // A missing project or file gives the default content id, so the version is then not
            // flagged current.
            var currentContentId = await dbContext.Projects
                .Where(p => p.Id == version.ProjectId)
                .Select(p => p.File.ContentId)
                .FirstOrDefaultAsync();

            return new BotflowVersionViewModel
            {
                Id = version.Id,
                ProjectId = version.ProjectId,
                ContentId = version.ContentId,
                VersionNumber = version.VersionNumber,
                BasedOnVersionId = version.BasedOnVersionId,
                VersionComment = version.VersionComment,
                CreatedBy = version.CreatedBy,
                CreatedDate = version.CreatedDate,
                IsCurrentVersion = version.ContentId == currentContentId,
                IsDeleted = version.IsDeleted,
                DeletedOn = version.DeletedOn
            };
        }

        /// <summary>
        /// Appends a version to a project in one transaction: optionally prunes the oldest
        /// non-current versions to stay under the cap, numbers the new one after the highest
        /// existing number, and links it to the version matching the project's current content.
        /// </summary>
        public async Task<BotflowVersionViewModel> SaveNewVersion(SaveBotflowVersionDto dto, string createdBy)
        {
            if (dto == null) throw new ArgumentNullException(nameof(dto));
            if (string.IsNullOrWhiteSpace(createdBy)) throw new ArgumentNullException(nameof(createdBy));

            // SingleAsync throws unless exactly one settings row exists.
            var settings = await dbContext.Settings.SingleAsync();
            bool enforceCap = settings.EnforceMaxBotflowVersions;
            // A limit of zero or less means no limit, so the cap check below can never trigger.
            int maxPerBotflow = settings.MaxBotflowVersions > 0 ? settings.MaxBotflowVersions : int.MaxValue;

            // This transaction is not wrapped in an execution strategy, unlike DeleteVersion's.
            var tx = await dbContext.Database.BeginTransactionAsync();
            try
            {
                var project = await dbContext.Projects.Include(p => p.File)
                    .FirstOrDefaultAsync(p => p.Id == dto.ProjectId);

                // Throwing here, or anywhere before the commit, leaves the transaction uncommitted
                // and the finally block's disposal rolls it back.
                if (project == null)
                {
                    throw new NotFoundException($"Project with ID {dto.ProjectId} not found.");
                }

                // Null when the project has no file; then no base version is looked up and the new
                // version is not flagged current.
                var currentContentId = project.File?.ContentId;

                // === CAP CHECK + DELETE SAVED VERSION (only if enabled) ===
                int currentCount = await dbContext.BotflowVersions.Where(v => v.ProjectId == dto.ProjectId && !v.IsDeleted).CountAsync();
                // Only non-deleted versions count toward the cap; soft-deleted ones neither count
                // nor get pruned here.
                if (enforceCap && currentCount >= maxPerBotflow)
                {
                    // If the limit was lowered, say to 10 while 12 exist, toFree is 3, leaving 9
                    // before the new one brings it back to 10.
                    int toFree = currentCount - maxPerBotflow + 1;  // e.g. at 10/10 → 1 → delete oldest 1 → save makes 10.

                    // Select candidates to PRUNE (oldest non-current)
                    var pruneCandidates = await dbContext.BotflowVersions
                        .Where(v => v.ProjectId == dto.ProjectId && !v.IsDeleted && v.ContentId != currentContentId)
                        .OrderBy(v => v.CreatedDate)
                        .Take(toFree)
                        .ToListAsync();

                    // Versions whose content is the project's current content are protected, so a
                    // project full of such versions cannot free enough slots.
                    if (pruneCandidates.Count < toFree)
                    {
                        throw new VersionLimitExceededException($"Cannot free enough versions to honor the {maxPerBotflow}-version limit for project {dto.ProjectId}. " +
                                $"Please manually prune protected versions or increase the limit.");
                    }

                    // HARD DELETE PRUNED (frees slot), clearing incoming refs first (as DeleteVersion does)
                    var prunedIds = pruneCandidates.Select(p => (int?)p.Id).ToList();
                    // Runs directly in the database, inside the transaction, and bypasses the
                    // change tracker, so any already-tracked entity keeps its old BasedOnVersionId
                    // in memory.
                    await dbContext.BotflowVersions.Where(v => prunedIds.Contains(v.BasedOnVersionId)).ExecuteUpdateAsync(s => s.SetProperty(v => v.BasedOnVersionId, (int?)null));
                    dbContext.BotflowVersions.RemoveRange(pruneCandidates);  // Clean but no FileContent
                    // The pruned rows' FileContent records are not removed.
                    await dbContext.SaveChangesAsync();

                    logger.LogInformation("Hard-deleted {PrunedCount} version(s) for project {ProjectId} to satisfy cap {Cap}. Deleted IDs: {Ids}",
                        pruneCandidates.Count, dto.ProjectId, maxPerBotflow, string.Join(",", pruneCandidates.Select(p => p.Id)));
                }
                // Takes the maximum over all of the project's versions, soft-deleted included; the
                // null fallback gives the first version of a project number 1.
                int maxVersionNumber = await dbContext.BotflowVersions
                    .Where(v => v.ProjectId == dto.ProjectId)
                    .Select(v => (int?)v.VersionNumber)
                    .MaxAsync() ?? 0;

                int nextVersionNumber = maxVersionNumber + 1;

                BotflowVersion? baseVersion = null;
                // The base is the newest non-deleted version holding the project's current
                // content, recording which version the new one was derived from.
                if (currentContentId.HasValue)
                {
                    baseVersion = await dbContext.BotflowVersions
                        .Where(v => v.ProjectId == dto.ProjectId && v.ContentId == currentContentId && !v.IsDeleted)
                        .OrderByDescending(v => v.VersionNumber)
                        .FirstOrDefaultAsync();
                }

                // The new version takes its ContentId from the DTO; the project's file is not
                // changed here, so the new version is not made current by saving it.
                var version = new BotflowVersion
                {
                    ProjectId = dto.ProjectId,
                    ContentId = dto.ContentId,
                    VersionNumber = nextVersionNumber,
                    BasedOnVersionId = baseVersion?.Id,
                    VersionComment = dto.VersionComment?.Trim(),
                    CreatedBy = createdBy,
                    CreatedDate = DateTime.UtcNow,
                    IsDeleted = false
                };

                dbContext.BotflowVersions.Add(version);
                // After this save the database-generated Id is set on the entity and used in the
                // result.
                await dbContext.SaveChangesAsync();

                await tx.CommitAsync();

                logger.LogInformation("Saved new version {VersionNumber} for project {ProjectId} by {User}",
                    version.VersionNumber, dto.ProjectId, createdBy);

                // IsCurrentVersion compares against the content id read before the save, so it is
                // true only when the DTO's content is already the project's current content.
                return new BotflowVersionViewModel
                {
                    Id = version.Id,
                    ProjectId = version.ProjectId,
                    ContentId = version.ContentId,
                    VersionNumber = version.VersionNumber,
                    BasedOnVersionId = version.BasedOnVersionId,
                    VersionComment = version.VersionComment,
                    CreatedBy = version.CreatedBy,
                    CreatedDate = version.CreatedDate,
                    IsDeleted = version.IsDeleted,
                    DeletedOn = version.DeletedOn,
                    IsCurrentVersion = version.ContentId == currentContentId
                };
            }
            finally
            {
                // Disposing without a prior commit rolls the transaction back, which covers every
                // exception path above.
                if (tx != null)
                    await tx.DisposeAsync();
            }
        }

        /// <summary>
        /// Makes a version's content the project's file content again, clears the version's deleted
        /// flag and stamps a job as edited; no new version row is created.
        /// </summary>
        public async Task<BotflowVersionViewModel> RestoreVersion(int versionId, string restoredBy)
        {
            if (string.IsNullOrWhiteSpace(restoredBy))
                throw new ArgumentNullException(nameof(restoredBy));

            // All lookups and checks run before the transaction starts, so a failure there changes
            // nothing.
            var version = await dbContext.BotflowVersions.FindAsync(versionId);
            if (version == null)
            {
                logger.LogWarning("Restore failed: version {VersionId} not found", versionId);
                throw new NotFoundException($"Botflow version with ID {versionId} was not found.");
            }

            // Jobs are included so a job can be stamped below without another query.
            var project = await dbContext.Projects
                .Include(p => p.File)
                .Include(p => p.Jobs)
                .FirstOrDefaultAsync(p => p.Id == version.ProjectId);

            if (project == null)
            {
                logger.LogError("Restore failed: project {ProjectId} not found for version {VersionId}", version.ProjectId, versionId);
                throw new InvalidOperationException($"Project with ID {version.ProjectId} does not exist.");
            }

            if (project.File == null)
            {
                logger.LogError("Restore failed: project {ProjectId} has no associated file", project.Id);
                throw new InvalidOperationException($"Project with ID {project.Id} does not have a valid file.");
            }

            // The content row must still exist; a version whose FileContent was pruned cannot be
            // restored.
            var content = await dbContext.FileContent.FindAsync(version.ContentId);
            if (content == null)
            {
                logger.LogError("Restore failed: file content {ContentId} not found", version.ContentId);
                throw new InvalidOperationException($"FileContent with ID {version.ContentId} does not exist.");
            }

            // Disposing it in finally without a commit rolls back if SaveChangesAsync or the
            // commit throws.
            var transaction = await dbContext.Database.BeginTransactionAsync();

            try
            {
                // Step 1: Unmark this version as deleted (restore it)
                version.IsDeleted = false;

                // Step 2: Restore file content
                project.File.Content = content;
                // Restored content leaves the project unpublished until it is published again.
                project.IsPublished = false;

                // Step 3: Update edited info in job
                var job = project.Jobs?.FirstOrDefault();
                // Only the first loaded job is stamped; a project without jobs is restored without
                // any job update.
                if (job != null)
                {
                    job.LastEdited = DateTime.UtcNow;
                    job.EditedBy = restoredBy;
                }

                // Step 4: Save everything
                await dbContext.SaveChangesAsync();
                // DeletedOn is left as it was; only IsDeleted is reset.
                await transaction.CommitAsync();

                logger.LogInformation(
                    "Successfully restored project {ProjectId} from version {VersionId} by {User}",
                    project.Id, version.Id, restoredBy);

                return new BotflowVersionViewModel
                {
                    Id = version.Id,
                    ProjectId = version.ProjectId,
                    ContentId = version.ContentId,
                    VersionNumber = version.VersionNumber,
                    BasedOnVersionId = version.BasedOnVersionId,
                    VersionComment = version.VersionComment,
                    CreatedBy = version.CreatedBy,
                    CreatedDate = version.CreatedDate,
                    IsDeleted = version.IsDeleted,
                    DeletedOn = version.DeletedOn,
                    IsCurrentVersion = project.File.ContentId == version.ContentId
                };
            }
            finally
            {
                // Runs after a successful commit as well, where disposing just releases the
                // transaction.
                transaction?.Dispose();
            }
        }

        /// <summary>
        /// Reports the cap setting, the count of non-deleted versions and the highest version
        /// number for a job's project; any exception is logged and the method returns default, a
        /// null result, instead of throwing.
        /// </summary>
        public async Task<ActionResult<BotflowVersionInfoViewModel>> GetVersionInformation(int botflowId)
        {
            try
            {
                // A missing job is not an error here; the counters below then keep their starting
                // values.
                Job job = await dbContext.Jobs.FirstOrDefaultAsync(x => x.Id == botflowId);

                Settings settings = await dbContext.Settings.FirstOrDefaultAsync();

                // -1 marks values that are unknown or not enforced, while the count starts at 0.
                int intLatestBotflowVersion = -1;
                int intMaxAllowedBotflowVersions = -1;
                int intCurrentBotflowVersionCount = 0;

                // The limit is reported only when enforcement is on; otherwise MaxBotflowVersions
                // stays -1.
                if (settings != null && settings.EnforceMaxBotflowVersions)
                {
                    intMaxAllowedBotflowVersions = settings.MaxBotflowVersions;
                }

                if (job != null)
                {
                    // Soft-deleted versions are included here, and a project with no versions
                    // yields 0 rather than -1.
                    intLatestBotflowVersion = await dbContext.BotflowVersions.Where(x => x.ProjectId == job.ProjectId)
                            .OrderByDescending(x => x.VersionNumber).Select(x => x.VersionNumber).FirstOrDefaultAsync();

                    // Counts only non-deleted versions. Example: versions 1 to 4 with one
                    // soft-deleted report LastBotflowVersion 4 and a count of 3.
                    intCurrentBotflowVersionCount = await dbContext.BotflowVersions.Where(x => x.ProjectId == job.ProjectId && x.IsDeleted == false).CountAsync();
                }

                var objBotflowVersionInfoViewModel = new BotflowVersionInfoViewModel
                {
                    EnforceMaxBotflowVersions = settings.EnforceMaxBotflowVersions,
                    MaxBotflowVersions = intMaxAllowedBotflowVersions,
                    CurrentBotflowVersionCount = intCurrentBotflowVersionCount,
                    LastBotflowVersion = intLatestBotflowVersion
                };

                // The view model converts implicitly to ActionResult of that type.
                return objBotflowVersionInfoViewModel;
            }
            catch (Exception ex)
            {
                // Returning default hides the failure from the caller apart from this log entry.
                logger.LogError(ex, "Failed to get botflow version info for BotflowId: {BotflowId}", botflowId);
                return default;
            }
        }
    }
}
