/*
 * Serves the botflow HTTP API under api/jobbotflows. It covers listing and reading botflows,
 * creating and editing them, running them, and managing their schedules, bots, start events and
 * user permissions. Each action takes the caller's name from the authenticated principal, hands
 * the request to the botflow service, and turns the service's exceptions into status codes.
 * Actions that change state then write an audit entry through the audit log service. Each entry
 * makes a second service call for the botflow's name, so it carries both id and name. The two
 * injected services are the only state the controller holds.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Diagnostics.CodeAnalysis;

namespace FoxCentral.Web.Api;

/// <summary>
/// Every action must pass the ValidLicense policy set here as well as any policies on the action
/// itself. Stacked Authorize attributes are combined so that all of them must succeed, which is how
/// Run requires ValidLicense, Enabled and NotBotEdition together.
/// </summary>
[ExcludeFromCodeCoverage]
[Produces("application/json")]
[Route("api/jobbotflows")]
[ApiController]
[Authorize(Policy = "ValidLicense")]
public class JobBotflowsController : ControllerBase
{
    /// <summary>
    /// Both dependencies are set once in the constructor and never reassigned; no other per-request
    /// or shared state exists in the controller.
    /// </summary>
    private readonly IJobBotflowService jobBotflowService;
    private readonly IAuditLogService auditLogService;

    public JobBotflowsController(IJobBotflowService jobBotflowService, IAuditLogService auditLogService)
    {
        // Throwing here turns a missing registration into an error at construction instead of a
        // NullReferenceException inside whichever action first touches the service.
        this.jobBotflowService = jobBotflowService ?? throw new ArgumentNullException(nameof(jobBotflowService));
        this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
    }

    [HttpGet]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    public async Task<ActionResult<IList<JobBotflowDto>>> Get()
    {
        // The caller's name is the only argument, so any filtering of which botflows are returned
        // happens inside the service.
        var username = User.Identity.Name;
        var jobBotflows = await jobBotflowService.GetJobBotflows(username);

        return Ok(jobBotflows);
    }

    [HttpGet("{jobBotflowId}")]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    [ProducesResponseType(410)]
    public async Task<ActionResult<JobBotflowDto>> GetJobBotflowById(int jobBotflowId)
    {
        // Each service exception maps to its own status: NotFoundException gives 404,
        // ArgumentOutOfRangeException gives 400, BotflowPermissionException gives 403 and
        // ArgumentNullException gives 410. The two argument exceptions are siblings under
        // ArgumentException, so their catch order does not change which handler runs.
        try
        {
            var jobBotflow = await jobBotflowService.GetJobBotflow(jobBotflowId, User.Identity.Name);
            return Ok(jobBotflow);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (ArgumentOutOfRangeException)
        {
            return BadRequest("Invalid job identifier");
        }
        catch (BotflowPermissionException)
        {
            // Forbid goes through the authentication scheme's forbid handling instead of writing a
            // plain 403 with a body.
            return Forbid();
        }
        catch (ArgumentNullException)
        {
            return StatusCode(410);
        }

    }

    [HttpGet("{jobBotflowId}/detail")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<JobBotflowDetailDto>> GetJobBotflowDetailById(int jobBotflowId)
    {
        try
        {
            // Unlike the plain read, this call passes no user name, so access depends only on the
            // DesignerOrAdmin and ValidLicense policies.
            var jobBotflow = await jobBotflowService.GetJobBotflowDetail(jobBotflowId);
            return Ok(jobBotflow);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (ArgumentOutOfRangeException)
        {
            return BadRequest("Invalid job identifier");
        }
    }

    [HttpPost]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(201)]
    [ProducesResponseType(409)]
    public async Task<ActionResult> Create(JobBotflowDetailDto jobBotflowDto)
    {
        var username = User.Identity.Name;
        try
        {
            // The audit entry, the Location header and the response body all use the object the
            // service returns, so they carry the id assigned on creation rather than anything the
            // client sent.
            var jobBotflow = await jobBotflowService.CreateJobBotflow(jobBotflowDto, username);

            // The audit write sits inside the try. An exception thrown while logging therefore
            // escapes the action unless it is an InvalidOperationException with the duplicate-name
            // message.
            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowModified,
                DetailOne = $"\"BotflowId: {jobBotflow.JobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflow.JobBotflowId)}\"",
                DetailTwo = "\"Botflow Created.  Value: " + JsonConvert.SerializeObject(jobBotflow).Replace("\"", "\"\"") + "\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = username
            });

            // CreatedAtAction builds the Location header from the detail route, so a new botflow
            // with id 12 is answered with 201 pointing at api/jobbotflows/12/detail.
            return CreatedAtAction(nameof(GetJobBotflowDetailById), new { jobBotflowId = jobBotflow.JobBotflowId },
                jobBotflow);
        }
        catch (InvalidOperationException ex) when (ex.Message.Contains("Botflow name is already in use"))
        {
            var errorResponse = new
            {
                message = ex.Message,
                id = ex.Data["id"],
                name = ex.Data["name"]
            };

            return Conflict(errorResponse);
        }
    }

    [HttpPut]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(204)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<ActionResult> Update(JobBotflowDetailDto jobBotflow)
    {
        var username = User.Identity.Name;
        try
        {
            // The audit write comes after this try block, so an exception thrown while logging is
            // not mapped by these handlers and leaves the action unhandled.
            await jobBotflowService.UpdateJobBotflow(jobBotflow, username);

        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (InvalidOperationException)
        {
            return BadRequest("Duplicate name");
        }
        catch (BotflowPermissionException)
        {
            return Forbid();
        }

        await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.BotflowModified,
            DetailOne = $"\"BotflowId: {jobBotflow.JobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflow.JobBotflowId)}\"",
            DetailTwo = "\"Botflow Updated.  Value: " + JsonConvert.SerializeObject(jobBotflow).Replace("\"", "\"\"") + "\"",
            IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = username
        });

        return NoContent();
    }

    [HttpPut("update-name")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(204)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<ActionResult> UpdateName(UpdateJobBotflowNameDto updateJobBotflowNameDto)
    {
        var username = User.Identity.Name;
        try
        {
            // Same exception mapping as Update: missing botflow 404, any InvalidOperationException
            // 400 with "Duplicate name", permission failure 403.
            await jobBotflowService.UpdateJobBotflowName(updateJobBotflowNameDto, username);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (InvalidOperationException)
        {
            return BadRequest("Duplicate name");
        }
        catch (BotflowPermissionException)
        {
            return Forbid();
        }

        await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.BotflowModified,
            DetailOne = $"\"BotflowId: {updateJobBotflowNameDto.JobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(updateJobBotflowNameDto.JobBotflowId)}\"",
            DetailTwo = "\"Name updated.  New value: " + updateJobBotflowNameDto.JobBotflowName + "\"",
            IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = username
        });

        return NoContent();
    }

    [HttpPut("update-description")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(204)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<ActionResult> UpdateDescription(UpdateJobBotflowDescriptionDto updateJobBotflowDescriptionDto)
    {
        // The null-conditional yields a null username when there is no identity object, where the
        // other actions read Identity.Name directly.
        var username = User.Identity?.Name;
        try
        {
            // Only NotFoundException and BotflowPermissionException are mapped here; no
            // InvalidOperationException handler exists for this action.
            await jobBotflowService.UpdateJobBotflowDescription(updateJobBotflowDescriptionDto, username);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (BotflowPermissionException)
        {
            return Forbid();
        }

        await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.BotflowModified,
            DetailOne = $"\"BotflowId: {updateJobBotflowDescriptionDto.JobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(updateJobBotflowDescriptionDto.JobBotflowId)}\"",
            DetailTwo = "\"Description updated.  New value: " + updateJobBotflowDescriptionDto.Description.Replace("\"", "\"\"") + "\"",
            IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = username
        });

        return NoContent();
    }

    [HttpDelete("{jobBotflowId}")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(204)]
    [ProducesResponseType(404)]
    public async Task<ActionResult> DeleteJobBotflow(int jobBotflowId)
    {
        try
        {
            // Only the id is passed; no user name reaches the service, so the DesignerOrAdmin
            // policy is the only per-user gate.
            await jobBotflowService.DeleteJobBotflow(jobBotflowId);
        }
        catch (NotFoundException exception)
        {
            // Unlike the other 404 responses, this one returns the exception's message as the
            // body.
            return NotFound(exception.Message);
        }

        await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.BotflowModified,
            DetailOne = $"\"BotflowId: {jobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflowId)}\"",
            DetailTwo = "\"Botflow Deleted.\"",
            IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = User.Identity.Name
        });

        return NoContent();
    }

    [HttpPost("{jobBotflowId}/run")]
    [Authorize(Policy = "Enabled")]
    [Authorize(Policy = "NotBotEdition")]
    [ProducesResponseType(typeof(JobBotflowRunResultDto), 202)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<ActionResult<JobBotflowRunResultDto>> Run(int jobBotflowId, [FromBody] JObject inputVariables)
    {
        try
        {
            // This route always passes -1 as the bot id, while the run-on-bot route passes the id
            // taken from the URL.
            var instanceId = await jobBotflowService.RunJobBotflow(jobBotflowId, inputVariables, User.Identity.Name, -1);
            var result = new JobBotflowRunResultDto { InstanceId = instanceId };

            // The entry is written only after the service has returned an instance id. Because it
            // sits inside the try, an InvalidOperationException or ArgumentException raised while
            // logging is also answered with 400.
            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowRunStarted,
                DetailOne = $"\"BotflowId: {jobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflowId)}\"",
                DetailTwo = $"\"InstanceId: {instanceId}\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = User.Identity.Name
            });

            // 202 carries the new instance id in a JobBotflowRunResultDto body.
            return Accepted(result);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (BotflowPermissionException)
        {
            return Forbid();
        }
        catch (Exception e) when (e is InvalidOperationException || e is ArgumentException)
        {
            return BadRequest(e.Message);
        }
    }

    /// <summary>
    /// The bot id segment is optional. When it is left out, the non-nullable int parameter gets its
    /// default of 0, not the -1 used by the other Run.
    /// </summary>
    [HttpPost("{jobBotflowId}/run-on-bot/{botId?}")]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(typeof(JobBotflowRunResultDto), 202)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<ActionResult<JobBotflowRunResultDto>> Run(int jobBotflowId, int botId, [FromBody] JObject inputVariables)
    {
        try
        {
            // Same flow as the other Run, including the catch order and audit text, except that
            // the URL's bot id is forwarded.
            var instanceId = await jobBotflowService.RunJobBotflow(jobBotflowId, inputVariables, User.Identity.Name, botId);

            var result = new JobBotflowRunResultDto { InstanceId = instanceId };

            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowRunStarted,
                DetailOne = $"\"BotflowId: {jobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflowId)}\"",
                DetailTwo = $"\"InstanceId: {instanceId}\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = User.Identity.Name
            });

            return Accepted(result);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (BotflowPermissionException)
        {
            return Forbid();
        }
        catch (Exception e) when (e is InvalidOperationException || e is ArgumentException)
        {
            return BadRequest(e.Message);
        }
    }

    [HttpPut("update-botflow-bots")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [Authorize(Policy = "NotBotEdition")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult> UpdateJobBotflowBots(UpdateJobBotflowBotDto updateBotflowBotDto)
    {
        var username = User.Identity.Name;
        try
        {
            // The entry logs only the BotIds list, serialized; a list holding 3 and 7 appears as
            // [3,7].
            await jobBotflowService.UpdateJobBotflowBots(updateBotflowBotDto, username);

            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowModified,
                DetailOne = $"\"BotflowId: {updateBotflowBotDto.JobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(updateBotflowBotDto.JobBotflowId)}\"",
                DetailTwo = "\"Botflow Bots Updated.  Value: " + JsonConvert.SerializeObject(updateBotflowBotDto.BotIds).Replace("\"", "\"\"") + "\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = username
            });

            return Ok();
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (Exception ex) when (ex is InvalidOperationException || ex is ArgumentNullException)
        {
            // InvalidOperationException and ArgumentNullException both become a 400 with no body,
            // so the client gets no reason.
            return BadRequest();
        }
    }

    [HttpPost("{jobBotflowId}/publish")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [Authorize(Policy = "NotBotEdition")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult> PublishUnpublishJobBotflow(int jobBotflowId, [FromQuery] bool published)
    {
        var username = User.Identity.Name;
        try
        {
            // One call both publishes and unpublishes depending on the query flag; POST
            // .../5/publish?published=false unpublishes botflow 5.
            await jobBotflowService.PublishUnpublishJobBotflow(jobBotflowId, published, username);

            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowPublished,
                DetailOne = $"\"BotflowId: {jobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflowId)}\"",
                DetailTwo = $"\"Botflow Published.  Value: {published}\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = username
            });

            return Ok();

        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (InvalidOperationException)
        {
            return BadRequest();
        }
    }

    [HttpGet("{jobBotflowId}/get-input-variables")]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(403)]
    public async Task<ActionResult<IList<InputVariableDto>>> GetInputVariables(int jobBotflowId)
    {
        try
        {
            // The caller's name is passed along. A BotflowPermissionException from the service
            // becomes 403 and a missing botflow 404.
            var inputVariables = await jobBotflowService.GetInputVariables(jobBotflowId, User.Identity.Name);
            return Ok(inputVariables);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (BotflowPermissionException)
        {
            return Forbid();
        }
    }

    /// <summary>
    /// This action needs DesignerOrAdmin, NotBotEdition, NotStandardEdition and the class-level
    /// ValidLicense all to pass. It uses PUT and takes the start event details in the body.
    /// </summary>
    [HttpPut("delete-startevent")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [Authorize(Policy = "NotBotEdition")]
    [Authorize(Policy = "NotStandardEdition")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult> DeleteStartEvent(DeleteJobBotflowStartEventDto deleteJobBotflowStartEventDto)
    {
        var username = User.Identity.Name;
        try
        {
            await jobBotflowService.DeleteJobBotflowStartEvent(deleteJobBotflowStartEventDto, username);

            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowModified,
                DetailOne = $"\"BotflowId: {deleteJobBotflowStartEventDto.JobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(deleteJobBotflowStartEventDto.JobBotflowId)}\"",
                DetailTwo = "\"Start Event Deleted.  Value: " + JsonConvert.SerializeObject(deleteJobBotflowStartEventDto).Replace("\"", "\"\"") + "\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = username
            });

            return Ok();

        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (Exception exception) when (exception is InvalidOperationException || exception is ArgumentNullException)
        {
            return BadRequest();
        }
    }

    [HttpPost("{jobBotflowId}/add-schedule")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [Authorize(Policy = "NotBotEdition")]
    [Authorize(Policy = "NotStandardEdition")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<ScheduleDto>> AddSchedule(int jobBotflowId, [FromBody] ScheduleDto scheduleDto)
    {
        var username = User.Identity.Name;
        try
        {
            // The route id selects the botflow and the body carries the schedule. The response
            // returns the service's result, while the audit entry records the DTO as submitted.
            var result = await jobBotflowService.AddScheduleEvent(scheduleDto, jobBotflowId, username);

            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowModified,
                DetailOne = $"\"BotflowId: {jobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflowId)}\"",
                DetailTwo = "\"Schedule Added.  Value: " + JsonConvert.SerializeObject(scheduleDto).Replace("\"", "\"\"") + "\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = username
            });

            return Ok(result);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (Exception ex) when (ex is InvalidOperationException || ex is ArgumentNullException)
        {
            // The exception message is returned as the 400 body, unlike UpdateJobBotflowBots,
            // which returns none.
            return BadRequest(ex.Message);
        }
    }

    [HttpPut("{jobBotflowId}/update-schedule")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [Authorize(Policy = "NotBotEdition")]
    [Authorize(Policy = "NotStandardEdition")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<ScheduleDto>> UpdateSchedule(int jobBotflowId, [FromBody] ScheduleDto scheduleDto)
    {
        var username = User.Identity.Name;
        try
        {
            // Mirrors AddSchedule: same policies, same exception mapping and the same split
            // between the returned schedule and the logged request DTO.
            var schedule = await jobBotflowService.UpdateScheduleEvent(scheduleDto, jobBotflowId, username);

            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowModified,
                DetailOne = $"\"BotflowId: {jobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflowId)}\"",
                DetailTwo = "\"Schedule updated.  New value: " + JsonConvert.SerializeObject(scheduleDto).Replace("\"", "\"\"") + "\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = username
            });

            return Ok(schedule);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (Exception ex) when (ex is InvalidOperationException || ex is ArgumentNullException)
        {
            return BadRequest(ex.Message);
        }
    }


    [HttpPut("{jobBotflowId}/update-manual-start")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [Authorize(Policy = "NotBotEdition")]
    [Authorize(Policy = "NotStandardEdition")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<JobBotflowDetailDto>> UpdateManualStart(int jobBotflowId)
    {
        var username = User.Identity.Name;
        try
        {
            // Only the id is needed; the response is the JobBotflowDetailDto the service returns
            // after the change.
            var result = await jobBotflowService.UpdateManualStart(jobBotflowId, username);

            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowModified,
                DetailOne = $"\"BotflowId: {jobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflowId)}\"",
                DetailTwo = "\"Botflow Manual Start Added.\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = username
            });

            return Ok(result);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (Exception ex) when (ex is InvalidOperationException || ex is ArgumentNullException)
        {
            return BadRequest(ex.Message);
        }
    }

    [HttpGet("get-running-instances/{jobBotflowId}")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public ActionResult<List<int>> GetRunningInstances(int jobBotflowId)
    {
        try
        {
            // This action is synchronous and handles only ArgumentOutOfRangeException. Any other
            // exception from the service propagates, including a NotFoundException.
            return Ok(jobBotflowService.GetRunningInstances(jobBotflowId));
        }
        catch (ArgumentOutOfRangeException)
        {
            return BadRequest("Invalid job identifier");
        }
    }

    [HttpPut("update-datasetfilepath")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<ActionResult> UpdateDatasetFilename(UpdateDatasetFilePathDto updateDatasetFilePathValidateDto)
    {
        var username = User.Identity.Name;

        try
        {
            // As in Update, the audit write follows the try, so failures while logging are not
            // turned into status codes.
            await jobBotflowService.UpdateJobBotflowDatasetFilePath(updateDatasetFilePathValidateDto, username);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (InvalidOperationException ex)
        {
            return BadRequest(ex.Message);
        }
        catch (BotflowPermissionException)
        {
            return Forbid();
        }

        await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.BotflowModified,
            DetailOne = $"\"BotflowId: {updateDatasetFilePathValidateDto.JobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(updateDatasetFilePathValidateDto.JobBotflowId)}\"",
            DetailTwo = "\"Dataset File Path updated.  Value: " + updateDatasetFilePathValidateDto.DatasetFilePath + "\"",
            IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = username
        });

        return NoContent();
    }

    [HttpGet("check-botflow/{jobBotflowId}")]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<BotflowWithErrorDto>> CheckJobBotflowForErrors(int jobBotflowId)
    {
        try
        {
            // No user name is passed, so any caller meeting the Enabled and ValidLicense policies
            // can run the check on any id.
            var botflowWithError = await jobBotflowService.CheckBotflowForError(jobBotflowId);
            return Ok(botflowWithError);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (ArgumentOutOfRangeException)
        {
            return BadRequest("Invalid botflow identifier");
        }
    }

    [HttpPut("assign-users")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult> AssignUsersToJobBotflows(JobBotflowUserPermissionDto jobBotflowUserPermissionDto)
    {
        var username = User.Identity.Name;
        try
        {
            // The service receives both the permission DTO and the name of the user making the
            // change.
            await jobBotflowService.AssignUsersToJobBotflow(jobBotflowUserPermissionDto, username);

            await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowUserPermissionModified,
                DetailOne = $"\"BotflowId: {jobBotflowUserPermissionDto.JobBotflowId} BotflowName: {await jobBotflowService.GetJobBotflowName(jobBotflowUserPermissionDto.JobBotflowId)}\"",
                DetailTwo = "\"Permission updated.  Value: " + JsonConvert.SerializeObject(jobBotflowUserPermissionDto).Replace("\"", "\"\"") + "\"",
                IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = username
            });

            return Ok();

        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (Exception ex) when (ex is BotflowPermissionException || ex is ArgumentNullException || ex is ArgumentOutOfRangeException)
        {
            return BadRequest();
        }
    }

    [HttpGet("get-permission-info/{jobBotflowId}")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<JobBotflowUserPermissionDetailDto>> GetBotflowPermissionInfo(int jobBotflowId)
    {
        try
        {
            // Only NotFoundException and ArgumentOutOfRangeException are mapped; the 400 message
            // names the id as invalid.
            var result = await jobBotflowService.GetBotflowPermissionInfo(jobBotflowId);

            return Ok(result);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
        catch (ArgumentOutOfRangeException)
        {
            return BadRequest("Invalid job botflow id.");
        }
    }

    [HttpGet("get-metadata")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    public async Task<ActionResult<BotflowMetadataResultDto>> GetBotflowsWithMetadata()
    {
        // There is no exception handling, so any failure in the service propagates out of the
        // action.
        var result = await jobBotflowService.GetBotflowsWithMetadata();
        return Ok(result);
    }

    [HttpPut("update-allow-concurrent-instances")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(400)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<IActionResult> UpdateAllowConcurrentInstances([FromBody] UpdateBotflowConcurrentInstancesViewModel updateBotflowConcurrentInstances)
    {
        try
        {
            // The view model goes to the service unchanged. No user name is passed and no audit
            // entry is written, unlike the other modifying actions.
            await jobBotflowService.UpdateAllowConcurrentInstancesAsync(updateBotflowConcurrentInstances);
            return Ok(new { message = "Botflow updated successfully" });
        }
        catch (ArgumentException ex)
        {
            // ArgumentException is caught first, so ArgumentNullException and
            // ArgumentOutOfRangeException also land here as 400 with their message.
            return BadRequest(ex.Message);
        }
        catch (KeyNotFoundException ex)
        {
            return NotFound(ex.Message);
        }
        catch (Exception ex)
        {
            // The catch-all must stay last, because placed earlier it would make the specific
            // handlers unreachable, which C# does not allow. It returns the raw exception message
            // with status 500.
            return StatusCode(500, ex.Message);
        }
    }
}
