/*
 * Keeps the product-key metadata last fetched from the license service in memory, answers trial
 * and edition questions from it, and writes it into the local database.
 * UpdateProductKeyInformation is the refresh path: it reads the API key, fetches and maps the
 * license, caches the result, then upserts the LicenseInformation row with Id 1 and replaces the
 * stored edition features. Under the site licensing model it also enforces per-role bot limits. It
 * demotes the newest bots first, removes demoted bots from their jobs, unpublishes projects left
 * with no bots, and records audit events plus one summary notification. Until a refresh succeeds,
 * the query methods see null metadata.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys;
using FoxCentral.Infrastructure.Mappers;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using FoxCentral.Infrastructure.DAL;
using ProductKey = FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys.ProductKey;

namespace FoxCentral.Infrastructure.Providers;

/// <summary>
/// Both interfaces are answered from the same cached ProductKeyInformation, so reads on this
/// instance reflect only refreshes done through this instance.
/// </summary>
public class ProductKeyMetadataManagerProvider : IProductKeyMetadataAccessor, IProductKeyMetadataManagerService
{
    private readonly ILicenseServiceClient licenseServiceClient;
    private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
    private readonly IMapper<ProductKey, ProductKeyMetadata> mapper;
    private readonly ILogger<ProductKeyMetadataManagerProvider> logger;
    private readonly FoxCentralContext dbContext;

    public ProductKeyMetadataManagerProvider(ILicenseServiceClient licenseServiceClient,
        ILicenseAPIKeyProvider licenseApiKeyProvider,
        IMapper<ProductKey, ProductKeyMetadata> mapper,
        ILoggerFactory loggerFactory,
        FoxCentralContext dbContext)
    {
        this.licenseServiceClient = licenseServiceClient;
        this.licenseApiKeyProvider = licenseApiKeyProvider;
        this.mapper = mapper;
        logger = loggerFactory.CreateLogger<ProductKeyMetadataManagerProvider>();
        // The context is the only dependency checked for null here; the others are stored as
        // given, and a null loggerFactory fails on the line above.
        this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
    }

    /// <summary>
    /// Only SetRestartFlag changes this value; nothing else in this class reads or resets it.
    /// </summary>
    public bool PendingRestart { get; private set; }
    /// <summary>
    /// Stays null until UpdateProductKeyInformation runs, and is overwritten with null whenever a
    /// fetch fails or returns nothing.
    /// </summary>
    private ProductKeyMetadata ProductKeyInformation { get; set; }

    public void SetRestartFlag(bool pendingRestart)
    {
        PendingRestart = pendingRestart;
    }

    public ProductKeyMetadata GetProductKeyInformation()
    {
        // With no API key this returns null even if metadata was cached earlier.
        if (!licenseApiKeyProvider.IsSet())
        {
            return null;
        }

        return ProductKeyInformation;
    }

    public int TrialDaysLeft()
    {
        var productKeyMetadata = GetProductKeyInformation();

        // The property pattern fails for null metadata as well as for non-trial keys, so both
        // cases fall through to -1.
        if (productKeyMetadata is { Trial: true })
        {
            var currentDate = DateTimeOffset.UtcNow;

            // TotalDays is fractional and the int cast truncates toward zero. With TrialDays 30
            // and a start 10.7 days ago, the result is 30 - 10 = 20. At 32.2 days it is -2, so
            // values run below zero once the trial has passed.
            var difference = currentDate.Subtract(productKeyMetadata.TrialStartDate).TotalDays;

            return productKeyMetadata.TrialDays - (int)difference;
        }

        return -1;
    }

    public DateTimeOffset GetTrialExpirationDate()
    {
        var productKeyMetadata = GetProductKeyInformation();

        // DateTime.MinValue at offset zero is the result both when no metadata is available and
        // when the key is not a trial.
        if (productKeyMetadata is null) return new DateTimeOffset(DateTime.MinValue, TimeSpan.Zero);

        if (!productKeyMetadata.Trial) return new DateTimeOffset(DateTime.MinValue, TimeSpan.Zero);

        // Adds whole trial days to the stored start, keeping its time of day and offset; e.g.
        // TrialDays 14 gives a start plus exactly 14 days.
        return productKeyMetadata.TrialStartDate.AddDays(productKeyMetadata.TrialDays);
    }

    public bool IsBotEdition()
    {
        // GetProductKeyInformation returns null when no key is set or nothing was fetched yet, and
        // dereferencing it then throws. A missing EditionId becomes 0, which matches neither
        // edition check.
        return GetProductKeyInformation().EditionId.GetValueOrDefault() == 302;
    }

    public bool IsStandardEdition()
    {
        return GetProductKeyInformation().EditionId.GetValueOrDefault() == 301;
    }

    private async Task<ProductKeyMetadata> GetProductKeyInfoFromCloud()
    {
        // The key is read outside the try, so an exception from the key provider reaches the
        // caller instead of being logged here.
        var key = licenseApiKeyProvider.GetAPIKey();

        try
        {
            var result = await licenseServiceClient.GetLicenseInfo(key);

            // A null response and a failed call both give the caller null, so callers cannot tell
            // them apart.
            if (result == null) return null;

            var mapada = mapper.Map(result);
            return mapada;
        }
        catch (Exception exception)
        {
            // Any exception from the client or the mapper is logged and swallowed here.
            logger.LogError($"Failed to fetch license key information from RPA API. Error: {exception.Message}",
                    exception);
            return null;
        }
    }

    public async Task UpdateProductKeyInformation()
    {
        // Without a key the cached metadata and the database are left as they are.
        if (!licenseApiKeyProvider.IsSet())
        {
            return;
        }

        logger.LogInformation("Retrieving license key information from RPA API.");
        // The cache is assigned before the null check, so a failed fetch also discards the
        // previously cached metadata.
        ProductKeyInformation = await GetProductKeyInfoFromCloud();
        if (ProductKeyInformation == null)
        {
            return;
        }

        // Database failures are caught inside UpdateSettingsWithLicenseInfo, so this await does
        // not throw for them.
        await UpdateSettingsWithLicenseInfo(ProductKeyInformation);
    }

    private async Task UpdateSettingsWithLicenseInfo(ProductKeyMetadata productKeyMetadata)
    {
        try
        {
            // License settings live in a single row with Id 1; when it is missing, a new row is
            // created and tracked and is saved by a later SaveChangesAsync.
            var licenseInfo = await dbContext.LicenseInformation.FirstOrDefaultAsync(x => x.Id == 1);
            if (licenseInfo is null)
            {
                licenseInfo = new LicenseInformation { Id = 1 };
                dbContext.LicenseInformation.Add(licenseInfo);
            }

            // Feature 10000 carries the licensing model as a string. A missing feature or an
            // unparsable value yields 0, and "1" yields 1; the integer is then cast to
            // LicensingModel as is.
            var licensingModelMetadata = productKeyMetadata.Edition?.EditionFeatures?.FirstOrDefault(f => f.FeatureID == 10000);
            var licensingModel = licensingModelMetadata != null && int.TryParse(licensingModelMetadata.FeatureValue, out var parsed) ? parsed : 0;

            // If EditionId is null, .Value throws InvalidOperationException. The catch below logs
            // it, and the feature sync and saves in this method are skipped.
            licenseInfo.LicenseEditionType = (LicenseEditionType)productKeyMetadata.EditionId!.Value;
            licenseInfo.LicensingModel = (LicensingModel)licensingModel;

            // SyncEditionFeatures saves through the same context, so the license-row changes above
            // are persisted there too, unless it returns early because no features came back.
            await SyncEditionFeatures(productKeyMetadata);

            // Only the site model copies the per-role counts and enforces them; other models leave
            // the stored counts untouched.
            if (licenseInfo.LicensingModel == LicensingModel.Site)
            {
                licenseInfo.DeveloperBotTotalLic = productKeyMetadata.DeveloperBotTotalLic;
                licenseInfo.AttendedBotTotalLic = productKeyMetadata.AttendedBotTotalLic;
                licenseInfo.UnattendedBotTotalLic = productKeyMetadata.UnattendedBotTotalLic;
                licenseInfo.DeveloperBotSiteLic = productKeyMetadata.DeveloperBotSiteLic;
                licenseInfo.AttendedBotSiteLic = productKeyMetadata.AttendedBotSiteLic;
                licenseInfo.UnattendedBotSiteLic = productKeyMetadata.UnattendedBotSiteLic;
                // The counts are saved before enforcement, so they persist even if enforcement
                // throws and is logged by the catch below.
                await dbContext.SaveChangesAsync();
                await EnforceBotRoleLicenseLimits(licenseInfo);
            }
            else
            {
                await dbContext.SaveChangesAsync();
            }

            licenseInfo = null;
        }
        catch (Exception e)
        {
            logger.LogError("Failed to update Settings with license information. Error: " + e.Message, e);
        }
    }

    /// <summary>
    /// Updates the database with new licensing limits if anything was removed.
    /// </summary>
    private async Task EnforceBotRoleLicenseLimits(LicenseInformation licenseInfo)
    {
        // These are tracked entities, so role changes made below are saved by the final
        // SaveChangesAsync. Because of the descending order, Take(n) in each step picks the
        // highest Ids. With bots 1 to 5 all Developer and a limit of 3, the two over the limit are
        // bots 5 and 4.
        var bots = await dbContext.Bots
            .OrderByDescending(b => b.Id) // Keep older bots, remove newer ones
            .ToListAsync();

        // Each human-readable change is collected here and joined into one notification at the
        // end.
        var changes = new List<string>();

        // STEP 1: Enforce Unassigned Limit
        var unassignedBots = bots.Where(b => b.BotRole == BotRoleType.Unassigned).ToList();
        // Every Unassigned bot is removed from every job, with no count involved. This uses the
        // roles as loaded, so bots demoted to Unassigned in the steps below stay in their jobs
        // unless step four removes them.
        if (unassignedBots.Any())
        {
            // The Id set is used both in the database query and in the in-memory filters below.
            var unassignedBotIds = unassignedBots.Select(b => b.Id).ToHashSet();

            // Find jobs that contain at least one of the unassigned bots
            var jobsWithUnassignedBots = await dbContext.Jobs
                .IncludeBots()
                .Include(j => j.Project)
                .Where(j => j.Bots.Any(b => unassignedBotIds.Contains(b.BotId)))
                .ToListAsync();

            foreach (var job in jobsWithUnassignedBots)
            {
                // Names are captured before the removal; a bot missing from the loaded list is
                // reported by its Id instead.
                var botsRemovedFromJob = job.Bots
                    .Where(b => unassignedBotIds.Contains(b.BotId))
                    .Select(b => bots.FirstOrDefault(x => x.Id == b.BotId)?.Name ?? b.BotId.ToString())
                    .ToList();

                // Removing the join entries changes the tracked collection, which is saved
                // together with everything else at the end of the method.
                job.Bots.RemoveAll(b => unassignedBotIds.Contains(b.BotId));

                foreach (var botName in botsRemovedFromJob)
                {
                    changes.Add($"Bot '{botName}' was removed from botflow '{job.Name}' because it has no assigned role.");

                    dbContext.AuditLogEvents.Add(new AuditLogEvent
                    {
                        Timestamp = DateTimeOffset.UtcNow,
                        Type = AuditLogEventType.Security,
                        Name = AuditLogEventKind.RpaCentralBotRemovedFromJob.ToString(),
                        Description = "A bot has been removed from a botflow due to license limit enforcement",
                        DetailOne = $"Bot '{botName}' removed from botflow '{job.Name}'",
                        DetailTwo = "Bot has no assigned role",
                        ApplicationName = "RPA Central",
                        BotRole = "-"
                    });
                }

                // Unpublish if no bots left
                if (!job.Bots.Any() && job.Project is { IsPublished: true })
                {
                    // The project is loaded through Include, so this flag change is tracked and
                    // saved at the end.
                    job.Project.IsPublished = false;
                    logger.LogWarning($"Job '{job.Name}' has no more bots after unassigned bot removal. Unpublishing project.");
                    changes.Add($"Botflow '{job.Name}' was unpublished because it has no more assigned bots after unassigned bot cleanup.");

                    dbContext.AuditLogEvents.Add(new AuditLogEvent
                    {
                        Timestamp = DateTimeOffset.UtcNow,
                        Type = AuditLogEventType.Security,
                        Name = AuditLogEventKind.RpaCentralJobNameUnpublished.ToString(),
                        Description = "A botflow has been unpublished due to no remaining licensed bots",
                        DetailOne = $"Botflow '{job.Name}' was unpublished",
                        DetailTwo = "No remaining assigned bots after unassigned bot cleanup",
                        ApplicationName = "RPA Central",
                        BotRole = "-"
                    });
                }
            }
        }

        // STEP 2: Developer Role
        if (!licenseInfo.DeveloperBotSiteLic.GetValueOrDefault() && licenseInfo.DeveloperBotTotalLic != null)
        {
            // Runs only when developer bots are not site-licensed and a total is set; a null total
            // means no limit is applied. Both the Developer role and the all-roles combination
            // count toward the limit.
            var devBots = bots.Where(b => b.BotRole is BotRoleType.Developer or BotRoleType.DeveloperAndAttendedAndUnattended).ToList();
            // With 5 matching bots and a total of 3, overLimit is 2; a total of 0 demotes every
            // matching bot, and a negative value means the count is under the limit.
            var overLimit = devBots.Count - licenseInfo.DeveloperBotTotalLic.Value;

            if (overLimit > 0)
            {
                logger.LogWarning($"Developer bot role over limit by {overLimit}. Demoting bots.");
                foreach (var bot in devBots.Take(overLimit))
                {
                    var oldRole = bot.BotRole;
                    // An all-roles bot drops to Unattended, losing its attended rights too; a
                    // plain Developer bot becomes Unassigned.
                    bot.BotRole = oldRole == BotRoleType.DeveloperAndAttendedAndUnattended
                        ? BotRoleType.Unattended
                        : BotRoleType.Unassigned;
                    changes.Add($"Bot '{bot.Name}' role changed from '{oldRole}' to '{bot.BotRole}' due to Developer license limit being exceeded.");

                    dbContext.AuditLogEvents.Add(new AuditLogEvent
                    {
                        Timestamp = DateTimeOffset.UtcNow,
                        Type = AuditLogEventType.Security,
                        Name = AuditLogEventKind.RpaCentralChangeUserBotRole.ToString(),
                        Description = "A bot role has been demoted due to license limit enforcement",
                        DetailOne = $"Bot '{bot.Name}' demoted from '{oldRole}' to '{bot.BotRole}'",
                        DetailTwo = "Developer License limit exceeded",
                        ApplicationName = "RPA Central",
                        BotRole = bot.BotRole.ToString()
                    });
                }
            }
        }

        // STEP 3: Attended Role
        if (!licenseInfo.AttendedBotSiteLic.GetValueOrDefault() && licenseInfo.AttendedBotTotalLic != null)
        {
            // Counts Attended and AttendedAndUnattended only. An all-roles bot demoted in the
            // developer step is now Unattended and is not counted here.
            var attendedBots = bots.Where(b => b.BotRole is BotRoleType.Attended or BotRoleType.AttendedAndUnattended).ToList();
            var overLimit = attendedBots.Count - licenseInfo.AttendedBotTotalLic.Value;

            if (overLimit > 0)
            {
                logger.LogWarning($"Attended bot role over limit by {overLimit}. Demoting bots.");
                foreach (var bot in attendedBots.Take(overLimit))
                {
                    var oldRole = bot.BotRole;
                    // AttendedAndUnattended keeps its unattended part; a plain Attended bot
                    // becomes Unassigned.
                    bot.BotRole = oldRole == BotRoleType.AttendedAndUnattended
                        ? BotRoleType.Unattended
                        : BotRoleType.Unassigned;
                    changes.Add($"Bot '{bot.Name}' role changed from '{oldRole}' to '{bot.BotRole}' due to Attended license limit being exceeded.");

                    dbContext.AuditLogEvents.Add(new AuditLogEvent
                    {
                        Timestamp = DateTimeOffset.UtcNow,
                        Type = AuditLogEventType.Security,
                        Name = AuditLogEventKind.RpaCentralChangeUserBotRole.ToString(),
                        Description = "A bot role has been demoted due to license limit enforcement",
                        DetailOne = $"Bot '{bot.Name}' demoted from '{oldRole}' to '{bot.BotRole}'",
                        DetailTwo = "Attended License limit exceeded",
                        ApplicationName = "RPA Central",
                        BotRole = bot.BotRole.ToString()
                    });
                }
            }
        }

        // This step sees the roles left by the two steps before it. For example, a bot turned from
        // all roles into Unattended above still counts against the unattended limit here.
        if (!licenseInfo.UnattendedBotSiteLic.GetValueOrDefault() && licenseInfo.UnattendedBotTotalLic != null)
        {
            var unattendedBots = bots.Where(b => b.BotRole is BotRoleType.Unattended or BotRoleType.AttendedAndUnattended or BotRoleType.DeveloperAndAttendedAndUnattended).ToList();
            var overLimit = unattendedBots.Count - licenseInfo.UnattendedBotTotalLic.Value;

            if (overLimit > 0)
            {
                logger.LogWarning($"Unattended bot role over limit by {overLimit}. Demoting bots.");
                // Materialised so that exactly the same bots are demoted and then removed from
                // jobs.
                var demoted = unattendedBots.Take(overLimit).ToList();
                foreach (var bot in demoted)
                {
                    var oldRole = bot.BotRole;
                    // Each combined role keeps its non-unattended part, and a plain Unattended bot
                    // becomes Unassigned.
                    bot.BotRole = oldRole == BotRoleType.AttendedAndUnattended ? BotRoleType.Attended :
                        oldRole == BotRoleType.DeveloperAndAttendedAndUnattended ? BotRoleType.Developer :
                        BotRoleType.Unassigned;
                    changes.Add($"Bot '{bot.Name}' role changed from '{oldRole}' to '{bot.BotRole}' due to Unattended license limit being exceeded.");

                    dbContext.AuditLogEvents.Add(new AuditLogEvent
                    {
                        Timestamp = DateTimeOffset.UtcNow,
                        Type = AuditLogEventType.Security,
                        Name = AuditLogEventKind.RpaCentralChangeUserBotRole.ToString(),
                        Description = "A bot role has been demoted due to license limit enforcement",
                        DetailOne = $"Bot '{bot.Name}' demoted from '{oldRole}' to '{bot.BotRole}'",
                        DetailTwo = "Unattended License limit exceeded",
                        ApplicationName = "RPA Central",
                        BotRole = bot.BotRole.ToString()
                    });
                }

                // BOTFLOW HANDLING FOR DEMOTED BOTS
                var demotedBotIds = demoted.Select(b => b.Id).ToHashSet();
                // Every bot demoted in this step is removed from its jobs, including those that
                // still keep an Attended or Developer role.
                var jobsWithDemotedBots = await dbContext.Jobs
                    .IncludeBots()
                    .Include(j => j.Project)
                    .Where(j => j.Bots.Any(b => demotedBotIds.Contains(b.BotId)))
                    .ToListAsync();

                foreach (var job in jobsWithDemotedBots)
                {
                    var botsRemovedFromJob = job.Bots
                        .Where(b => demotedBotIds.Contains(b.BotId))
                        .Select(b => bots.FirstOrDefault(x => x.Id == b.BotId)?.Name ?? b.BotId.ToString())
                        .ToList();

                    job.Bots.RemoveAll(b => demotedBotIds.Contains(b.BotId));

                    foreach (var botName in botsRemovedFromJob)
                    {
                        changes.Add($"Bot '{botName}' was removed from botflow '{job.Name}'.");

                        dbContext.AuditLogEvents.Add(new AuditLogEvent
                        {
                            Timestamp = DateTimeOffset.UtcNow,
                            Type = AuditLogEventType.Security,
                            Name = AuditLogEventKind.RpaCentralBotRemovedFromJob.ToString(),
                            Description = "A bot has been removed from a botflow due to license limit enforcement",
                            DetailOne = $"Bot '{botName}' removed from botflow '{job.Name}'",
                            DetailTwo = "Bot has no assigned role",
                            ApplicationName = "RPA Central",
                            BotRole = "-"
                        });
                    }

                    // Same rule as in step one: a job left with no bots unpublishes its project
                    // only if that project was published.
                    if (!job.Bots.Any() && job.Project is { IsPublished: true })
                    {
                        job.Project.IsPublished = false;
                        logger.LogWarning($"Job '{job.Name}' has no more bots after demotion. Unpublishing project.");
                        changes.Add($"Botflow '{job.Name}' was unpublished because it has no more assigned bots after license limit enforcement.");

                        dbContext.AuditLogEvents.Add(new AuditLogEvent
                        {
                            Timestamp = DateTimeOffset.UtcNow,
                            Type = AuditLogEventType.Security,
                            Name = AuditLogEventKind.RpaCentralJobNameUnpublished.ToString(),
                            Description = "A botflow has been unpublished due to no remaining licensed bots",
                            DetailOne = $"Botflow '{job.Name}' was unpublished",
                            DetailTwo = "No remaining assigned bots after unassigned bot cleanup",
                            ApplicationName = "RPA Central",
                            BotRole = "-"
                        });
                    }
                }
            }
        }

        // A single notification lists all changes, one per line; no notification is created when
        // nothing changed.
        if (changes.Any())
        {
            dbContext.Notifications.Add(new Notification
            {
                NotificationType = NotificationType.Info,
                Description = string.Join("\n", changes)
            });
        }

        // One save applies the role changes, job removals, unpublishing, audit events and the
        // notification together. It runs even when nothing changed.
        await dbContext.SaveChangesAsync();
    }

    private async Task SyncEditionFeatures(ProductKeyMetadata productKeyMetadata)
    {
        var cloudFeatures = productKeyMetadata.Edition?.EditionFeatures;
        logger.LogInformation("Syncing edition features for edition: {Edition}", productKeyMetadata.Edition?.InternalName ?? "Unknown");
        // With no features from the cloud, the stored features are kept and nothing is saved here,
        // so the caller's own SaveChangesAsync persists the license row.
        if (cloudFeatures == null || !cloudFeatures.Any())
        {
            logger.LogWarning("No edition features returned from cloud. Skipping sync.");
            return;
        }

        // These Ids only choose which features are logged in detail; all cloud features are stored
        // below.
        int[] trackedFeatureIds =
        [
            40047, 40049, 40050, 40051, 40052
        ];

        foreach (var feature in cloudFeatures.Where(f => trackedFeatureIds.Contains(f.FeatureID)))
        {
            logger.LogInformation("Feature [{FeatureId}] {FeatureName}: Value = {FeatureValue}, Overridable = {FeatureOverridable}",
                feature.FeatureID, (FeatureId)feature.FeatureID, feature.FeatureValue, feature.FeatureOverridable);
        }

        // The stored feature set is fully replaced: all existing rows are deleted and the cloud
        // list is inserted. One SaveChangesAsync applies both, along with any pending license-row
        // changes.
        var existing = await dbContext.EditionFeatures.ToListAsync();
        dbContext.EditionFeatures.RemoveRange(existing);

        dbContext.EditionFeatures.AddRange(
            cloudFeatures.Select(f => new EditionFeature
            {
                FeatureId = (FeatureId)f.FeatureID,
                FeatureValue = f.FeatureValue,
                FeatureOverridable = f.FeatureOverridable
            })
        );

        await dbContext.SaveChangesAsync();
        // The count covers every cloud feature stored, not only the tracked ones that were logged.
        logger.LogInformation($"Edition features synced. {cloudFeatures.Count()} features updated.");
    }
}
