using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Services;
using Microsoft.AspNetCore.DataProtection;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Services
{
    /// <summary>
    /// Provides services for handling encrypted files, including encryption, decryption, and project file
    /// management.
    /// </summary>
    /// <remarks>EncryptedFileService implements IEncryptedFileService to  provide methods for securely managing
    /// and interacting with encrypted files.  It leverages data protection mechanisms to ensure file content is
    /// encrypted and decrypted  securely, while also handling project file creation, updates, and user-specific version
    /// management.  Typical operations include: <list type="bullet"> <item> <description>Creating new project
    /// files.</description> </item> <item> <description>Updating existing project files with new
    /// content.</description> </item> <item> <description>Managing versioning for saved files.</description> </item>
    /// <item> <description>Encrypting and decrypting file content and passwords.</description> </item> </list> <para />
    /// Dependencies include: <list type="bullet"> <item> <description><see cref="FoxCentralContext"/> for database
    /// access.</description> </item> <item> <description><see cref="IDataProtectionProvider"/> for data
    /// protection.</description> </item> <item> <description><see cref="ILogger{TCategoryName}"/> for
    /// logging.</description> </item> </list></remarks>
    public class EncryptedFileService : IEncryptedFileService
    {
        private readonly FoxCentralContext foxCentralContext;
        private readonly IDataProtector protector;
        private readonly ILogger<EncryptedFileService> logger;

        public EncryptedFileService(
            FoxCentralContext foxCentralContext,
            IDataProtectionProvider protector,
            ILogger<EncryptedFileService> logger)
        {
            this.foxCentralContext = foxCentralContext;
            // The purpose string isolates this protector from other Data Protection consumers.
            // Changing it makes every stored file and password protected under the old string
            // impossible to unprotect.
            this.protector = protector.CreateProtector("EncryptedFileService");
            this.logger = logger ?? throw new ArgumentNullException(nameof(logger)); // Assign logger
        }
        
        public byte[] GetUnprotectedFileContent(byte[] protectedBytes)
        {
            // A null input gives null back instead of an exception. Bytes that were not protected
            // by this protector make Unprotect throw.
            if (protectedBytes == null) return null;
            return protector.Unprotect(protectedBytes);
        }

        /// <summary>
        /// Asynchronously retrieves and decrypts the content of a file identified by its unique ID.
        /// </summary>
        /// <param name="fileId">The unique identifier of the file to retrieve. Must be a valid, existing file ID.</param>
        /// <returns>A byte array containing the decrypted content of the file. The array will be empty if the file content is
        /// empty.</returns>
        public async Task<byte[]> GetUnprotectedFileContentAsync(int fileId)
        {
            // FirstAsync throws when no file has this id, rather than returning null.
            File file = await foxCentralContext.Files.Include(x => x.Content).FirstAsync(x => x.Id == fileId);
            return GetUnprotectedFileContent(file.Content.Bytes); 
        }

        /// <summary>
        /// Gets the file content as a JSON string, handling encryption if necessary.
        /// </summary>
        /// <param name="fileWithContent">The file with content to convert.</param>
        /// <returns>The file content as a JSON string.</returns>
        public string GetFileContentAsJson(File fileWithContent)
        {
            // A missing file or missing content yields an empty string, not null.
            if (fileWithContent == null || fileWithContent.Content?.Bytes == null)
                return string.Empty;

            byte[] contentBytes = fileWithContent.Content.Bytes;

            // Check if the file requires decryption (e.g., if it's a BOT FILE type)
            if (fileWithContent.FileType == FileType.NewBotfile || fileWithContent.FileType == FileType.OldBotfile)
            {
                contentBytes = protector.Unprotect(fileWithContent.Content.Bytes);
            }

            return Encoding.UTF8.GetString(contentBytes);
        }



        /// <summary>
        /// Handles updating logic based on bot version
        /// </summary>
        /// <param name="projectId">The ID of the project</param>
        /// <param name="unprotectedFileContent">The unencrypted file content in bytes</param>
        /// <param name="editedBy">User editing the project</param>
        /// <param name="hasDataset">Does the BOT use a file?</param>
        /// <param name="versionComment">Manual version comment if any</param>
        /// <param name="blnFirstSave">First save, then overwrite</param>
        /// <param name="strBotVersion">Bot version</param>
        public async Task UpdateProjectFileAsync(
            int projectId,
            byte[] unprotectedFileContent,
            string editedBy,
            bool hasDataset,
            string? versionComment = null,
            string? blnFirstSave = null,
            string? strBotVersion = null
            , bool? hasInputVariables = null,
            bool? hasSteps = null)
        {
            //validate inputs
            ValidateInputs(unprotectedFileContent, editedBy);
            //Encrypt the input bytes
            byte[] protectedFileContent = ProtectFile(unprotectedFileContent); 
            // The transaction is committed inside SaveAsOverwriteAsync and SaveAsNewVersionAsync,
            // not here. Any exception from settings, project loading, the cap check or saving
            // rolls back everything written so far.
            await using var tx = await foxCentralContext.Database.BeginTransactionAsync(System.Data.IsolationLevel.Serializable); //Makes sure a version is not deleted while we use it for our upload and data update
            try
            {
                (bool enforceCap, int maxPerBotflow) = await LoadSettingsAsync(strBotVersion);
                Project project = await LoadProjectAsync(projectId);
                if (strBotVersion == null)
                {
                    await HandleOldBotAsync(projectId, project, protectedFileContent, editedBy, hasDataset, versionComment, tx);
                }
                else
                {
                    await HandleNewBotAsync(projectId, project, protectedFileContent, editedBy, hasDataset, versionComment, blnFirstSave, enforceCap, maxPerBotflow, tx, hasInputVariables, hasSteps);
                }
            }
            catch (Exception ex)
            {
                // The rollback runs before the rethrow, so callers see the original exception and
                // no half-written version or content row is left behind.
                await tx.RollbackAsync();
                throw;
            }
        }
        /// <summary>
        /// Validates inputs for the edit file method
        /// </summary>
        /// <param name="fileContent">file content bytes</param>
        /// <param name="editedBy">email of editor</param>
        private static void ValidateInputs(byte[] fileContent, string editedBy)
        {
            if (string.IsNullOrWhiteSpace(editedBy))
                throw new ArgumentException("Editor name is required.", nameof(editedBy));
            if (fileContent == null || fileContent.Length == 0)
                throw new ArgumentException("File content must not be empty.", nameof(fileContent));
        }

        /// <summary>
        /// Protects file bytes using passwordless encryption
        /// </summary>
        /// <param name="content">unprotected file bytes</param>
        /// <returns>protected file bytes</returns>
        private byte[] ProtectFile(byte[] content)
        {
            try
            {
                return protector.Protect(content);
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Encryption failed.", ex);
            }
        }
        /// <summary>
        /// Gets the version cap settings
        /// </summary>
        /// <param name="strBotVersion">is new bot version?</param>
        private async Task<(bool, int)> LoadSettingsAsync(string strBotVersion)
        {
            bool enforceCap = false;
            int maxPerBotflow = int.MaxValue; // Initialize to max int, not null
            var settings = await foxCentralContext.Settings.FirstOrDefaultAsync();
            // Without settings, or for old bot files, the cap is never enforced.
            if (settings != null && strBotVersion != null)
            {
                enforceCap = settings.EnforceMaxBotflowVersions;
                // A configured limit of zero or less means no limit, so int.MaxValue is used and
                // the count check can never trip.
                maxPerBotflow = settings.MaxBotflowVersions > 0 ? settings.MaxBotflowVersions : int.MaxValue;
            }
            return (enforceCap, maxPerBotflow);
        }
        /// <summary>
        /// Gets the project by ID or throws if missing
        /// </summary>
        /// <param name="projectId">id of project</param>
        private async Task<Project> LoadProjectAsync(int projectId)
        {
            Project? project = await foxCentralContext.Projects.Include(p => p.File).FirstOrDefaultAsync(p => p.Id == projectId);
            if (project == null)
                throw new InvalidOperationException($"Project with ID {projectId} not found.");
            if (project.File == null)
                throw new InvalidOperationException($"Project with ID {projectId} has no associated file.");
            return project;
        }
        /// <summary>
        /// Handles old bot logic for updates.
        /// </summary>
        /// <param name="projectId">The ID of the project</param>
        /// <param name="project">The project</param>
        /// <param name="protectedFileContent">encrypted file content in bytes</param>
        /// <param name="editedBy">editor email</param>
        /// <param name="hasDataset">Has a dataset file?</param>
        /// <param name="versionComment">version comment</param>
        /// <param name="tx">database transaction</param>
        private async Task HandleOldBotAsync(
            int projectId,
            Project project,
            byte[] protectedFileContent,
            string editedBy,
            bool hasDataset,
            string versionComment,
            Microsoft.EntityFrameworkCore.Storage.IDbContextTransaction tx)
        {
            BotflowVersion? botflowversion = await foxCentralContext.BotflowVersions.FirstOrDefaultAsync(x => x.ContentId == project.File.ContentId);
            int? maxVersion = await foxCentralContext.BotflowVersions
                                        .Where(x => x.ProjectId == projectId)
                                        .OrderByDescending(x => x.VersionNumber)
                                        .Select(x => (int?)x.VersionNumber)
                                        .FirstOrDefaultAsync();
            if (botflowversion != null && maxVersion != null)
            {
                // Any version number other than the highest counts as editing an older version, so
                // the edit becomes a new version. For example, if the file points at version 2 and
                // the maximum is 4, version 5 is created. The current maximum is overwritten in
                // place.
                if (botflowversion.VersionNumber < maxVersion.Value ||
                    botflowversion.VersionNumber > maxVersion.Value)
                {
                    await SaveAsNewVersionAsync(projectId, project, protectedFileContent, editedBy, hasDataset, versionComment, tx);
                }
                else
                {
                    await SaveAsOverwriteAsync(projectId, project, protectedFileContent, editedBy, hasDataset, versionComment, tx);
                }
            }
            else
            {
               //If no versions or max version exist, save as overwrite
                await SaveAsOverwriteAsync(projectId, project, protectedFileContent, editedBy, hasDataset, versionComment, tx);
            }
        }
        /// <summary>
        /// Handles new bot file save logic
        /// </summary>
        /// <param name="projectId">The ID of the project</param>
        /// <param name="project">The project.</param>
        /// <param name="protectedFileContent">Protected (encrypted) file content.</param>
        /// <param name="editedBy">Editor email.</param>
        /// <param name="hasDataset">Are there datasets used in this bot?</param>
        /// <param name="versionComment">Version comment.</param>
        /// <param name="blnFirstSave">blnFirstSave</param>
        /// <param name="enforceCap">enforceCap</param>
        /// <param name="maxPerBotflow">maxPerBotflow</param>
        /// <param name="tx">tx</param>
        private async Task HandleNewBotAsync(
            int projectId,
            Project project,
            byte[] protectedFileContent,
            string editedBy,
            bool hasDataset,
            string versionComment,
            string? blnFirstSave,
            bool enforceCap,
            int maxPerBotflow,
            Microsoft.EntityFrameworkCore.Storage.IDbContextTransaction tx
            ,bool? hasInputVariables = null,
            bool? hasSteps = null)
        {
            // A save with no comment, or with any first-save marker present, overwrites the
            // current content. Only a commented, non-first save creates a numbered version.
            if (versionComment == null || blnFirstSave != null)
            {
                await SaveAsOverwriteAsync(projectId, project, protectedFileContent, editedBy, hasDataset, versionComment, tx, hasInputVariables, hasSteps);
            }
            else
            {
                if (enforceCap)
                {
                    int activeVersionsCount = await foxCentralContext.BotflowVersions
    .Where(v => v.ProjectId == projectId && !v.IsDeleted)
    .CountAsync();

                    // Only non-deleted versions count toward the cap. For example, with a cap of 5
                    // and five active versions, the sixth save throws before anything is written.
                    if (activeVersionsCount >= maxPerBotflow)
                    {
                        throw new VersionLimitExceededException(
                            $"New version would exceed the configured limit ({maxPerBotflow}) for project {projectId}. " +
                            "Please delete older versions or raise the limit and try again.");
                    }
                }
                await SaveAsNewVersionAsync(projectId, project, protectedFileContent, editedBy, hasDataset, versionComment, tx, hasInputVariables, hasSteps);
            }
        }
        /// <summary>
        /// Overwrites the file as an independent process
        /// </summary>
        /// <param name="projectId">The ID of the project</param>
        /// <param name="project">The project.</param>
        /// <param name="protectedFileContent">Encrypted file content</param>
        /// <param name="editedBy">editor email.</param>
        /// <param name="hasDataset">Are there data sets?</param>
        /// <param name="versionComment">version comment.</param>
        /// <param name="tx">database transaction</param>
        private async Task SaveAsOverwriteAsync(
            int projectId,
            Project project,
            byte[] protectedFileContent,
            string editedBy,
            bool hasDataset,
            string? versionComment,
            Microsoft.EntityFrameworkCore.Storage.IDbContextTransaction tx
            , bool? hasInputVariables = null,
            bool? hasSteps = null )
        {
            // This throws if the file has no content id, because the overwrite path needs an
            // existing content row to update.
            int contentId = project.File.ContentId.Value;
            //When possible, using the bot version is safer, but not guaranteed. ContentId is nullable. We dont have safe access to FileContent in entities.
            //If it exists then edit it
            FileContent? existingFileContent = foxCentralContext.ChangeTracker.Entries<FileContent>()
    .Select(e => e.Entity)
    .FirstOrDefault(fc => fc.Id == contentId);

            if (existingFileContent != null)
            {
                existingFileContent.Bytes = protectedFileContent;
            }
            else
            {
                //Otherwise, make a new one.
                FileContent fileContentStub = new FileContent { Id = contentId };
                // A stub with only the key is attached so that the row does not have to be loaded
                // first.
                foxCentralContext.FileContent.Attach(fileContentStub);
                foxCentralContext.Entry(fileContentStub).Property(fc => fc.Bytes).CurrentValue = protectedFileContent;
                // Marking only Bytes as modified makes the UPDATE touch that single column,
                // leaving the other columns of the stub at their default values unwritten.
                foxCentralContext.Entry(fileContentStub).Property(fc => fc.Bytes).IsModified = true;
            }

            // The content is saved before the jobs are touched. The job changes are tracked edits
            // persisted by the later SaveChangesAsync in this method.
            await foxCentralContext.SaveChangesAsync();
            await UpdateJobsAsync(projectId, editedBy, hasDataset, hasInputVariables, hasSteps);

            // The lookup uses the content id the file still points to, since overwriting keeps the
            // same content row.
            BotflowVersion? previousVersion = await ResolvePreviousVersionAsync(projectId, project.File.ContentId);

            if (versionComment == null)
            {
                versionComment = "Initial Version";
            }

            // An existing version keeps its own comment, and no new version row is added. The
            // supplied comment only matters when version 1 is being created here.
            if (previousVersion != null)
            {
                versionComment = previousVersion.VersionComment;
            }
            //If no previous version then add the new version and save the comment
            if (previousVersion == null)
            {
                // The first overwrite of a project with no matching version creates version 1
                // pointing at the overwritten content row.
                BotflowVersion newVersion = new BotflowVersion
                {
                    ProjectId = projectId,
                    ContentId = contentId,
                    VersionNumber = 1,
                    BasedOnVersionId = null,
                    VersionComment = versionComment,
                    CreatedBy = editedBy,
                    CreatedDate = DateTime.UtcNow,
                    IsDeleted = false
                };

                foxCentralContext.BotflowVersions.Add(newVersion);
            }

            await foxCentralContext.SaveChangesAsync();
            // The commit belongs to the transaction opened in UpdateProjectFileAsync, and it is
            // the last step, so all saves above commit together.
            await tx.CommitAsync();
        }
        /// <summary>
        /// Saves a file as new version.
        /// </summary>
        /// <param name="projectId">The ID of the project</param>
        /// <param name="project">The project.</param>
        /// <param name="protectedFileContent">Encrypted file content.</param>
        /// <param name="editedBy">editor email</param>
        /// <param name="hasDataset">Has a dataset file</param>
        /// <param name="versionComment">version comment.</param>
        /// <param name="tx">database transaction</param>
        /// <param name="hasInputVariables">hasInputVariables</param>
        /// <param name="hasSteps">hasSteps</param>
        private async Task SaveAsNewVersionAsync(
            int projectId,
            Project project,
            byte[] protectedFileContent,
            string editedBy,
            bool hasDataset,
            string versionComment,
            Microsoft.EntityFrameworkCore.Storage.IDbContextTransaction tx
            , bool? hasInputVariables = null,
            bool? hasSteps = null)
        {
            // The old content id is captured before the file is repointed, because it identifies
            // the version this save is based on.
            int? oldContentId = project.File.ContentId;

            // Create new FileContent entity
            FileContent newFileContent = new FileContent
            {
                Bytes = protectedFileContent
            };

            await foxCentralContext.FileContent.AddAsync(newFileContent);
            // Saving here gives the new content row its generated Id, which the version row below
            // stores as ContentId.
            await foxCentralContext.SaveChangesAsync();

            // Update project content
            project.File.FileType = FileType.NewBotfile;
            project.File.Content = newFileContent;
            await foxCentralContext.SaveChangesAsync();
            await UpdateJobsAsync(projectId, editedBy, hasDataset, hasInputVariables, hasSteps);
            // The maximum includes deleted versions, so version numbers are never reused. For
            // example, with versions 1 to 4 where 4 is deleted, the next number is 5. With no
            // rows, the maximum is 0 and the next number is 1.
            int maxVersionNumber = await foxCentralContext.BotflowVersions
            .Where(v => v.ProjectId == projectId)
            .Select(v => (int?)v.VersionNumber)
            .MaxAsync() ?? 0;

            int nextVersionNumber = maxVersionNumber + 1;
            // The new version records the non-deleted version that held the previous content as
            // its base. If that version was deleted or never existed, BasedOnVersionId stays null.
            BotflowVersion? previousVersion = await ResolvePreviousVersionAsync(projectId, oldContentId);
            string trimmed = versionComment?.Trim();
            // A null, empty or whitespace comment becomes "Project updated". Otherwise the trimmed
            // text is stored.
            string effectiveComment = string.IsNullOrWhiteSpace(trimmed) ? "Project updated" : trimmed;
            // Version 1 is always labelled "Initial Version", whatever comment was supplied.
            if (nextVersionNumber == 1)
            {
                effectiveComment = "Initial Version";
            }

            BotflowVersion newVersion = new BotflowVersion
            {
                ProjectId = projectId,
                ContentId = newFileContent.Id,
                VersionNumber = nextVersionNumber,
                BasedOnVersionId = previousVersion?.Id,
                VersionComment = effectiveComment,
                CreatedBy = editedBy,
                CreatedDate = DateTime.UtcNow,
                IsDeleted = false
            };

            foxCentralContext.BotflowVersions.Add(newVersion);
            await foxCentralContext.SaveChangesAsync();
            // The commit comes after the version row is saved. The log line below therefore only
            // runs for a committed save.
            await tx.CommitAsync();

            logger.LogInformation(
                "Updated project {ProjectId}, saved version {VersionNumber} by {User}",
                projectId, nextVersionNumber, editedBy);
        }
        /// <summary>
        /// Updates the jobs associated with a project after a save event.
        /// </summary>
        /// <param name="projectId">The ID of the project</param>
        /// <param name="editedBy">editor email</param>
        /// <param name="hasDataset">Does the project have a dataset?</param>
        /// <param name="hasInputVariables">hasInputVariables</param>
        /// <param name="hasSteps">hasSteps</param>
        private async Task UpdateJobsAsync(int projectId, string editedBy, bool hasDataset, bool? hasInputVariables = null, bool? hasSteps = null)
        {
            DateTimeOffset nowUtc = DateTimeOffset.UtcNow;

            // Every job of the project is loaded and changed as a tracked entity. Nothing is
            // written here; the caller's next SaveChangesAsync persists these edits.
            await foxCentralContext.Jobs
                .Where(j => j.ProjectId == projectId)
                .ForEachAsync(job =>
                {
                    // The dataset path is only cleared when the bot no longer uses a dataset. An
                    // existing path is kept otherwise.
                    if (!hasDataset)
                    {
                        job.DatasetFilePath = string.Empty;
                    }
                    job.LastEdited = nowUtc;
                    job.EditedBy = editedBy;
                    // The flags are written to the shared content row through each job. Several
                    // jobs of one project all set the same values.
                    job.Project.File.Content.HasInputVariables = hasInputVariables;
                    job.Project.File.Content.RequiresDataset = hasDataset;
                    job.Project.File.Content.HasSteps = hasSteps;
                });
        }
        /// <summary>
        /// Helper method to resolve the previous version given a content ID.
        /// </summary>
        /// <param name="projectId">The ID of the project</param>
        /// <param name="contentId">file content id</param>
        private async Task<BotflowVersion?> ResolvePreviousVersionAsync(int projectId, int? contentId)
        {

            // A content id of 0 never matches a version. A null id is passed on to the query
            // unchanged.
            if (contentId == 0)
            {
                return null;
            }

            // Deleted versions are skipped. When several versions share the content, the highest
            // number wins.
            return await foxCentralContext.BotflowVersions
                .Where(v => v.ProjectId == projectId && v.ContentId == contentId && !v.IsDeleted)
                .OrderByDescending(v => v.VersionNumber)
                .FirstOrDefaultAsync();
        }
        /// <summary>
        /// needs file name, content, and userId from controller since userEmail isnt in the file
        /// </summary>
        /// <param name="fileName">The new file name.</param>
        /// <param name="userName">The email of the user who uploads the file.</param>
        /// <param name="unprotectedFileContent">The unprotected (unencrypted) file content.</param>
        /// <returns>The new project's ID.</returns>
        public async Task<int> CreateProjectWithFileAsync(string fileName, string userName, byte[] unprotectedFileContent)
        {
            byte[] protectedFileContent = protector.Protect(unprotectedFileContent);

            File file = new File();
            file.FileName = fileName;
            file.Content = new FileContent(protectedFileContent);
            file.FileType = FileType.NewBotfile;
            try
            {
                protectedFileContent = protector.Protect(unprotectedFileContent);
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "Failed to encrypt file content for new project.");
                throw new InvalidOperationException("File encryption failed.", ex);
            }

            // The user must exist before anything is written. An unknown user name throws, and no
            // content row is added.
            FoxCentralUser? user = await foxCentralContext
                .FoxCentralUsers
                .FirstOrDefaultAsync(new UserHasUsernameSpecification(userName));

            if (user == null)
            {
                throw new InvalidOperationException($"User '{userName}' not found.");
            }

            try
            {
                // Save file content first
                FileContent newFileContent = new FileContent { Bytes = protectedFileContent };
                await foxCentralContext.FileContent.AddAsync(newFileContent);
                await foxCentralContext.SaveChangesAsync();

                // Save file and project
                File newFile = new File
                {
                    FileName = fileName,
                    Content = newFileContent,
                    FileType = FileType.NewBotfile
                };

                Project project = new Project
                {
                    File = newFile,
                    BotflowSignature = Guid.NewGuid().ToString(),
                    User = user
                };

                await foxCentralContext.Projects.AddAsync(project);
                await foxCentralContext.SaveChangesAsync();

                await foxCentralContext.SaveChangesAsync();

                // The project Id is filled in by the SaveChangesAsync above, so it is only valid
                // after that call.
                return project.Id;
            }
            catch (Exception ex)
            {
                logger.LogError(ex, "Failed to create new project for user {User}", userName);
                throw;
            }
        }

        /// <summary>
        /// Does not save the file to the database. Use when you need to create a file but not save it immediately. Perfect for file exchanges.
        /// </summary>
        public File CreateProtectedFile(string fileName, byte[] unprotectedFileContent)
        {
            // Nothing is added to the context here. The caller decides whether and when the
            // returned file is saved.
            byte[] protectedFileContent = protector.Protect(unprotectedFileContent);

            File file = new File();
            file.Content = new FileContent(protectedFileContent);
            file.FileType = FileType.NewBotfile;
            file.FileName = fileName;
            return file;
        }

        /// <summary>
        /// Uses data protection for encrypting passwords in a user-context sensitive way.
        /// </summary>
        public string EncryptPassword(string password)
        {
            // Convert password to bytes
            byte[] passwordBytes = Encoding.UTF8.GetBytes(password);

            // Encrypt using DataProtection
            byte[] encryptedBytes = protector.Protect(passwordBytes);

            // Convert to Base64 for safe database storage
            return Convert.ToBase64String(encryptedBytes);
        }

        /// <summary>
        /// Uses data protection for decrypting passwords in a user-context sensitive way.
        /// </summary>
        public string DecryptPassword(string encryptedPassword)
        {
            // Convert Base64 back to bytes
            byte[] encryptedBytes = Convert.FromBase64String(encryptedPassword);

            // Decrypt using DataProtection
            byte[] decryptedBytes = protector.Unprotect(encryptedBytes);

            // Convert back to string
            return Encoding.UTF8.GetString(decryptedBytes);
        }

        /// <summary>
        /// Returns a byte array that is encrypted, for use in other access-control-necessary services.
        /// </summary>
        public byte[] GetProtectedFileContent(byte[] unprotectedBytes) 
        {
            // As in GetUnprotectedFileContent, null passes through as null.
            if (unprotectedBytes == null) return null;
            return protector.Protect(unprotectedBytes);
        }
    }
}
