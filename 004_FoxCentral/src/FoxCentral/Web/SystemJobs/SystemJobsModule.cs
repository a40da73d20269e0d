/*
 * Registers each of the four system jobs with Autofac, together with a JobSchedule that pairs the
 * job type with a Quartz cron expression. The certificate, license and bot-version schedules keep
 * their hour and day fields but get a random second and minute each time the schedule is resolved.
 * The audit log purge schedule is used exactly as configured.
 */
using Autofac;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Factories;
using FoxCentral.Web.SystemJobs.AuditLog;
using FoxCentral.Web.SystemJobs.Certificates;
using FoxCentral.Web.SystemJobs.License;
using FoxCentral.Web.SystemJobs.ProductVersion;
using Microsoft.Extensions.Logging;

namespace FoxCentral.Web.SystemJobs;

public class SystemJobsModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterType<ManagedCertificateUpdateJob>().AsSelf();
        builder.Register(context =>
        {
            var licenseApiSettings = context.Resolve<LicensingApiSettings>();
            var logger = GetLogger(context);

            // The hour and day fields come from the settings. Only the first two fields are
            // replaced with random values.
            var cronExpression = OffsetCronExpression(licenseApiSettings.CertificateUpdateJobsSchedule);

            logger.LogInformation("Cron expression for certificate update job is " + cronExpression);

            return new JobSchedule(typeof(ManagedCertificateUpdateJob), cronExpression);
        }).AsSelf();

        builder.RegisterType<LicenseInfoUpdateJob>().AsSelf();
        builder.Register(context =>
        {
            var logger = GetLogger(context);
            // The fixed expression means second 0, minute 0, hour 0, every day. After offsetting
            // it might read "17 42 0 * * ?", which fires once a day at a random time between
            // 00:00:00 and 00:59:59.
            var cronExpression = OffsetCronExpression("0 0 0 * * ?");

            logger.LogInformation("Cron expression for certificate get license info job is " + cronExpression);
            return new JobSchedule(typeof(LicenseInfoUpdateJob), cronExpression);
        }).AsSelf();

        builder.RegisterType<BotVersionUpdateJob>().AsSelf();
        builder.Register(context =>
        {
            var licenseApiSettings = context.Resolve<LicensingApiSettings>();
            var logger = GetLogger(context);
            var cronExpression = OffsetCronExpression(licenseApiSettings.BotVersionUpdateJobSchedule);
            logger.LogInformation("Cron expression for update bot version job is " + cronExpression);
            return new JobSchedule(typeof(BotVersionUpdateJob), cronExpression);
        }).AsSelf();

        builder.RegisterType<AuditLogPurgeJob>().AsSelf();
        builder.Register(context =>
        {
            var auditLogSettings = context.Resolve<AuditLogSettings>();
            var logger = GetLogger(context);

            logger.LogInformation("Cron expression for audit log auto purge is " + auditLogSettings.PurgeSchedule);
            // This schedule is not offset, so the purge fires exactly at the times the settings
            // give.
            return new JobSchedule(typeof(AuditLogPurgeJob), auditLogSettings.PurgeSchedule);
        }).AsSelf();
    }

    /// <summary>
    /// Replaces the first two space-separated fields, which are seconds and minutes in Quartz cron,
    /// with random values from 0 to 59 and keeps the other fields as they are. The expression must
    /// have at least two fields, or the index assignment throws.
    /// </summary>
    private string OffsetCronExpression(string expression)
    {
        var rnd = new Random();
        var minutes = rnd.Next(0, 60);
        var seconds = rnd.Next(0, 60);

        var splitExpression = expression.Split(' ');
        splitExpression[0] = seconds.ToString();
        splitExpression[1] = minutes.ToString();
        return string.Join(" ", splitExpression);
    }

    private ILogger<SystemJobsModule> GetLogger(IComponentContext context)
    {
        var loggerFactory = context.Resolve<ILoggerFactory>();
        return loggerFactory.CreateLogger<SystemJobsModule>();
    }
}
