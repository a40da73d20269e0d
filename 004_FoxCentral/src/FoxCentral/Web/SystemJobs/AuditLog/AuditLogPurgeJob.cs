/*
 * A Quartz job that asks the audit log service to purge events, passing the current UTC time as
 * the reference point. The attribute keeps two runs of this job from overlapping. Any exception is
 * logged as an error and swallowed, so the scheduler does not see the run fail.
 */
using FoxCentral.Web.Services;
using Microsoft.Extensions.Logging;
using Quartz;

namespace FoxCentral.Web.SystemJobs.AuditLog;

[DisallowConcurrentExecution]
public class AuditLogPurgeJob : IJob
{
    private readonly ILogger<AuditLogPurgeJob> logger;
    private readonly IAuditLogService auditLogService;

    public AuditLogPurgeJob(IAuditLogService auditLogService, ILoggerFactory loggerFactory)
    {
        this.logger = loggerFactory is null ? throw new ArgumentNullException(nameof(loggerFactory)) : loggerFactory.CreateLogger<AuditLogPurgeJob>();
        this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
    }

    public async Task Execute(IJobExecutionContext context)
    {
        try
        {
            logger.LogInformation("Purging audit log events.");

            await auditLogService.PurgeAuditLogEvents(DateTimeOffset.UtcNow);
        }
        catch (Exception ex)
        {
            logger.LogError(ex, "Failed to purge audit log events.");
        }
    }
}
