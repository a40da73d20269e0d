/*
 * Sends audit events to the activity log client, purges old events and downloads the log. Every
 * operation first reads the application info and does nothing when SessionId is empty. Otherwise
 * that id, parsed as a Guid, tags the event or request. Events are mapped from their DTOs before
 * they are sent.
 */
using FoxCentral.ActivityLogs.Service;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Models.Dtos;
using FoxCentralActivityLog.Client;
using FoxCentralActivityLog.Client.Models;

namespace FoxCentral.Web.Services;

public class AuditLogService : IAuditLogService
{
    private readonly IFoxClient _foxClient;
    private readonly IAuditLogEventMapper _mapper;
    private readonly IApplicationInfoProvider _applicationInfoProvider;
    private readonly ActivityLogConfig _clientConfig;
    private readonly IAuditLogRetentionService _retentionService;

    public AuditLogService(IFoxClient foxClient, IApplicationInfoProvider applicationInfoProvider,
        IAuditLogEventMapper mapper, IAuditLogRetentionService retentionService)
    {
        _foxClient = foxClient;
        _mapper = mapper;
        _applicationInfoProvider = applicationInfoProvider;
        _retentionService = retentionService;
        // The client configuration is read once, at construction, and later supplies the retention
        // period.
        _clientConfig = FoxClientConfigProvider.Get();
    }

    public async Task SaveLogEventSentFromClient(AuditLogEventDto auditLogEventDto, string ip, string username)
    {
        var applicationInfo = await _applicationInfoProvider.GetApplicationInfoAsync();

        if (string.IsNullOrEmpty(applicationInfo.SessionId))
            return;

        // The mapper adds the caller's IP and username to the client event.
        var auditLogEvent = _mapper.Map(auditLogEventDto, ip, username);
        // Guid.Parse throws a FormatException when a non-empty SessionId is not a GUID.
        auditLogEvent.SessionId = Guid.Parse(applicationInfo.SessionId!);
        await _foxClient.SaveLogEventSentFromClient(auditLogEvent);
    }

    public async Task SaveLogEventSentFromInternal(AuditLogInternalEventDto auditLogInternalEventDto)
    {
        var applicationInfo = await _applicationInfoProvider.GetApplicationInfoAsync();

        if (string.IsNullOrEmpty(applicationInfo.SessionId))
            return;

        var auditLogEvent = _mapper.Map(auditLogInternalEventDto);
        auditLogEvent.SessionId = Guid.Parse(applicationInfo.SessionId!);
        await _foxClient.SaveLogEventSentFromInternal(auditLogEvent);
    }

    public async Task PurgeAuditLogEvents(DateTimeOffset currentTime)
    {
        var applicationInfo = await _applicationInfoProvider.GetApplicationInfoAsync();

        if (string.IsNullOrEmpty(applicationInfo.SessionId))
            return;
        // Purges using the configured retention period cast to int, counted from the caller's
        // current time.
        var request = new PurgeAuditLogEventsRequest
        {
            SessionId = Guid.Parse(applicationInfo.SessionId),
            CurrentTime = currentTime,
            Filter = new PurgeAuditLogEventsFilterSmall
            {
                RetentionPeriod = (int)_clientConfig.AuditLogRetentionPeriod
            }
        };
        await _foxClient.PurgeAuditLogEvents(request);
    }

    public async Task<string> DownloadAuditLog()
    {
        var applicationInfo = await _applicationInfoProvider.GetApplicationInfoAsync();

        if (string.IsNullOrEmpty(applicationInfo.SessionId))
            return null!;
        // Without a session the method returns null; otherwise the retention service, not the
        // activity log client, produces the download.
        return await _retentionService.DownloadAuditLog();
    }
}
