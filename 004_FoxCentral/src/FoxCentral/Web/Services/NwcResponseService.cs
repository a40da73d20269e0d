/*
 * Sends a job instance's completion report to its callback endpoint and returns the callback event
 * that the client produces. The report is chosen in a fixed order. A user termination or process
 * kill on the most recent job instance event comes first. Next come counts of unsuccessful work
 * events. Otherwise a success report is sent with the output variables, which are read from the
 * database when the caller passes none. Only the entry point that takes a job instance id stores
 * the resulting event and saves; the DTO overloads return it unsaved.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications.OutputVariables;
using FoxCentral.Domain.Specifications.WorkEvent;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Models;
using FoxCentral.Web.Mappers;
using Microsoft.EntityFrameworkCore;
using static FoxCentral.Web.Mappers.JobInstanceFailedRetryMapper;

namespace FoxCentral.Web.Services;

public class NwcResponseService : INwcResponseService
{
    private readonly FoxCentralContext dbContext;
    private readonly INwcClient nwcClient;

    public NwcResponseService(FoxCentralContext dbContext, INwcClient nwcClient)
    {
        this.dbContext = dbContext;
        this.nwcClient = nwcClient;
    }

    public async Task BuildAndSendInitialInstanceFinishReport(int jobInstanceId)
    {
        await BuildAndSendInitialInstanceFinishReport(jobInstanceId, null);
    }

    /// <summary>
    /// Passing null for outputVariables means the success path queries them by job instance id.
    /// </summary>
    public async Task BuildAndSendInitialInstanceFinishReport(int jobInstanceId, IList<OutputVariable> outputVariables)
    {
        // SingleAsync throws when no job instance, or more than one, has this id, so a missing id
        // surfaces as an exception rather than a silent skip.
        var jobInstanceDto = await dbContext.JobInstances
            .Select(FailedRetryProjection)
            .SingleAsync(ji => ji.Id == jobInstanceId);

        // Without a callback URL, or for a parallel instance, nothing is sent and no callback
        // event is stored.
        if (jobInstanceDto.NwcCallbackUrl == null
            || jobInstanceDto.IsParallel)
        {
            return;
        }
        NwcCallbackEvent nwcEvent = await BuildAndSendFinishReportFromFailedAttempt(jobInstanceDto, outputVariables);
        // The event returned by the client is tagged with the job instance id and marked as not
        // user-initiated before being added, so it is persisted only by the save that follows.
        nwcEvent.JobInstanceId = jobInstanceId;
        nwcEvent.UserInitiated = false;
        dbContext.NwcCallbackEvents.Add(nwcEvent);
        await dbContext.SaveChangesAsync();
    }

    public async Task<NwcCallbackEvent> BuildAndSendFinishReportFromFailedAttempt(FailedRetryInstanceDto failedJobInstanceRetryDto)
    {
        NwcCallbackEvent nwcEvent = await BuildAndSendFinishReportFromFailedAttempt(failedJobInstanceRetryDto, null);
        return nwcEvent;
    }

    public async Task<NwcCallbackEvent> BuildAndSendFinishReportFromFailedAttempt(FailedRetryInstanceDto failedJobInstanceRetryDto, IList<OutputVariable> outputVariables)
    {
        if (failedJobInstanceRetryDto == null)
        {
            throw new ArgumentNullException(nameof(failedJobInstanceRetryDto));
        }

        // The termination check runs before the work-event query, so a terminated instance gets
        // the termination message even if some of its work events failed.
        if (failedJobInstanceRetryDto.MostRecentJobInstanceEvent != null)
        {
            if (failedJobInstanceRetryDto.MostRecentJobInstanceEvent.Status is JobInstanceEventType.UserTerminated or JobInstanceEventType.ProcessKill)
            {
                // If user-terminated, skip counting number of steps.
                NwcCallbackEvent terminatedEvent = await SendUserTerminatedFailureReport(
                    failedJobInstanceRetryDto.Id, failedJobInstanceRetryDto.NwcCallbackUrl, failedJobInstanceRetryDto.NwcCorrelationId,
                    failedJobInstanceRetryDto.MostRecentJobInstanceEvent.Status, failedJobInstanceRetryDto.MostRecentJobInstanceEvent.FoxEvent.Message);
                return terminatedEvent;
            }
        }
        // Any unsuccessful work event switches the report to failure; an empty list falls through
        // to the success report.
        IList<WorkEvent> failedWorkEvents = await GetFailedWorkEventsForJobInstance(failedJobInstanceRetryDto.Id);
        if (failedWorkEvents.Any())
        {
            NwcCallbackEvent failureEvent = await SendJobInstanceWorkEventFailureReport(failedJobInstanceRetryDto.NwcCallbackUrl, failedJobInstanceRetryDto.NwcCorrelationId, failedWorkEvents);
            return failureEvent;
        }
        NwcCallbackEvent successEvent = await SendJobInstanceSuccessfulCompletionReport(failedJobInstanceRetryDto.Id, failedJobInstanceRetryDto.NwcCallbackUrl, failedJobInstanceRetryDto.NwcCorrelationId, outputVariables);
        return successEvent;
    }

    /// <summary>
    /// Makes the same failure-or-success choice as the public overload, but uses failed work events
    /// the caller has already loaded; ??= queries output variables only when none were passed in.
    /// </summary>
    private async Task<NwcCallbackEvent> SendNwcResponseForCompletedJobInstance(string callbackUri, string correlationId, int jobInstanceId, IList<WorkEvent> failedWorkEvents, IList<OutputVariable> outputVariables)
    {
        if (failedWorkEvents.Any())
        {
            NwcCallbackEvent failureEvent = await SendJobInstanceWorkEventFailureReport(callbackUri, correlationId, failedWorkEvents);
            return failureEvent;
        }
        else
        {
            OutputVariableHasJobInstanceIdSpecification outputSpecification = new(jobInstanceId);
            outputVariables ??= await dbContext.OutputVariables.Where(outputSpecification.ToExpression()).ToListAsync();
            NwcCallbackEvent successEvent = await nwcClient.PostCompletedJobInstanceResult(callbackUri, correlationId, outputVariables);
            return successEvent;
        }
    }

    /// <summary>
    /// Only null triggers the query. An empty list passed in is sent as-is, so a caller can report
    /// success with no output variables.
    /// </summary>
    private async Task<NwcCallbackEvent> SendJobInstanceSuccessfulCompletionReport(int jobInstanceId, string nwcCallbackUrl, string nwcCorrelationId, IList<OutputVariable> outputVariables = null )
    {
        if (outputVariables == null)
        {
            OutputVariableHasJobInstanceIdSpecification outputSpecification = new(jobInstanceId);
            outputVariables = await dbContext.OutputVariables.Where(outputSpecification.ToExpression()).ToListAsync();
        }

        NwcCallbackEvent successEvent = await nwcClient.PostCompletedJobInstanceResult(
            nwcCallbackUrl, nwcCorrelationId, outputVariables);

        return successEvent;
    }

    private async Task<NwcCallbackEvent> SendUserTerminatedFailureReport(int jobInstanceId, string nwcCallbackUri, string nwcCorrelationId, JobInstanceEventType status, string eventMessage)
    {
        // For job instance 42 with status UserTerminated and a null event message, the text reads
        // "Job instance 42 was terminated early due to user action UserTerminated. " with a
        // trailing space; the enum is written by name.
        var message = new NwcFailureMessage
        {
            // Status, foxEvent message
            Error = $"Job instance {jobInstanceId} was terminated early due to user action {status}. {eventMessage ?? ""}"
        };
        NwcCallbackEvent failureEvent = await nwcClient.PostFailedJobInstanceResult(nwcCallbackUri, nwcCorrelationId, message);

        return failureEvent;
    }

    private async Task<NwcCallbackEvent> SendJobInstanceWorkEventFailureReport(string callbackUri, string correlationId, IList<WorkEvent> failedWorkEvents)
    {
        // Send a failure completion report
        int numFinishedEarly = failedWorkEvents.Count(x => x.Status == WorkEventType.Finished);
        // Each count matches exactly one status, so work events with any other status appear in
        // none of the three figures. For example, two Finished events and one Cancelled event
        // produce "2 work item(s) finished early, 1 work item(s) cancelled, and 0 work item(s)
        // failed".
        int numCancelled = failedWorkEvents.Count(x => x.Status == WorkEventType.Cancelled);
        int numFailed = failedWorkEvents.Count(x => x.Status == WorkEventType.Failed);
        var message = new NwcFailureMessage
        {
            Error = $"Job run failed to complete with {numFinishedEarly} work item(s) finished early, {numCancelled} work item(s) cancelled, and {numFailed} work item(s) failed"
        };
        NwcCallbackEvent failureEvent = await nwcClient.PostFailedJobInstanceResult(callbackUri, correlationId, message);

        return failureEvent;
    }

    private async Task<IList<WorkEvent>> GetFailedWorkEventsForJobInstance(int jobInstanceId)
    {
        // FoxEvent and WorkItem are loaded with each work event so they are available on the
        // returned entities. The specification's expression becomes part of the database query, so
        // filtering happens there rather than in memory.
        var failedWorkEvents = await dbContext.WorkEvents
            .Include(x => x.FoxEvent)
            .Include(x => x.WorkItem)
            .Where(new UnsuccessfulWorkEventOnJobInstanceSpecification(jobInstanceId).ToExpression())
            .ToListAsync();
        return failedWorkEvents;
    }
}
