/*
 * A Quartz job that asks the product version helper to update the Rpab version. Overlapping runs
 * are disallowed. Any exception is logged as an error and swallowed. Its schedule comes from the
 * bot version setting, registered in SystemJobsModule.
 */
using FoxCentral.Web.Helpers;
using Microsoft.Extensions.Logging;
using Quartz;

namespace FoxCentral.Web.SystemJobs.ProductVersion;

[DisallowConcurrentExecution]
public class BotVersionUpdateJob : IJob
{
    private readonly ILogger<BotVersionUpdateJob> logger;
    private readonly IProductVersionHelper productVersionHelper;

    public BotVersionUpdateJob(IProductVersionHelper productVersionHelper, ILoggerFactory loggerFactory)
    {
        this.logger = loggerFactory is null ? throw new ArgumentNullException(nameof(loggerFactory)) : loggerFactory.CreateLogger<BotVersionUpdateJob>();
        this.productVersionHelper = productVersionHelper;
    }

    public async Task Execute(IJobExecutionContext context)
    {
        try
        {
            logger.LogInformation("BotVersionUpdateJob triggered.");

            await productVersionHelper.UpdateRpabVersion();
        }
        catch (Exception ex)
        {
            logger.LogError(ex, "Unable to complete job 'BotVersionUpdateJob'");
        }
    }
}
