using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Coordinators;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace FoxCentral.Web.Api;

/// <summary>
/// Controller responsible for managing instances.
/// </summary>
[Produces("application/json")]
[Route("api/instances")]
[ApiController]
[Authorize(Policy = "ValidLicense")]
[ExcludeFromCodeCoverage]
public class InstancesController : ControllerBase
{
    private readonly IInstanceService instanceService;
    private readonly IInstanceActivityService instanceActivityService;
    private readonly IWorkCoordinator workCoordinator;
    private readonly IWorkTracker workTracker;
    private readonly IUserService userService;
    private readonly IAuditLogService auditLogService;

    /// <summary>
    /// Initializes a new instance of the <see cref="InstancesController"/> class.
    /// </summary>
    /// <param name="instanceService">The instance service.</param>
    /// <param name="instanceActivityService">The instance activity service.</param>
    /// <param name="workCoordinator">The work coordinator.</param>
    /// <param name="workTracker">The work tracker.</param>
    /// <param name="userService">The user service.</param>
    /// <param name="auditLogService">The audit log service.</param>
    /// <exception cref="ArgumentNullException">Thrown when any of the dependencies is null.</exception>
    public InstancesController(
        IInstanceService instanceService,
        IInstanceActivityService instanceActivityService,
        IWorkCoordinator workCoordinator,
        IWorkTracker workTracker,
        IUserService userService,
        IAuditLogService auditLogService)
    {
        this.instanceService = instanceService ?? throw new ArgumentNullException(nameof(instanceService));
        this.instanceActivityService =
            instanceActivityService ?? throw new ArgumentNullException(nameof(instanceActivityService));
        this.workCoordinator = workCoordinator ?? throw new ArgumentNullException(nameof(workCoordinator));
        this.workTracker = workTracker ?? throw new ArgumentNullException(nameof(workTracker));
        this.userService = userService ?? throw new ArgumentNullException(nameof(userService));
        this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
    }

    /// <summary>
    /// Retrieves instances associated with the current user.
    /// </summary>
    /// <returns>A list of <see cref="InstanceDto"/> representing the instances.</returns>
    [HttpGet()]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    public async Task<ActionResult<IReadOnlyList<InstanceDto>>> GetInstances()
    {
        var identity = User.Identity!.Name;
        var result = await this.instanceService.GetInstances(identity);
        return Ok(result);
    }

    /// <summary>
    /// Retrieves a page of instances.
    /// </summary>
    /// <param name="page">The page number.</param>
    /// <param name="pageSize">The number of items per page.</param>
    /// <param name="sortField">The field to sort the instances by.</param>
    /// <param name="sortDirection">The sort direction.</param>
    /// <param name="getOnlyCurrentPage">A flag indicating whether to retrieve only the current page.</param>
    /// <returns>An <see cref="InstancePageResultDto"/> representing the page of instances.</returns>
    [HttpGet("get-pages")]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<InstancePageResultDto>> GetPagesOfInstances(
        [FromQuery] int page,
        [FromQuery] int pageSize,
        [FromQuery] string sortField,
        [FromQuery] string sortDirection,
        [FromQuery] bool getOnlyCurrentPage)
    {
        try
        {
            var identity = User.Identity!.Name;
            var result = await this.instanceService
                .GetPagesOfInstances(
                    identity,
                    new InstancePageDto
                    {
                        Page = page,
                        PageSize = pageSize,
                        SortDirection = sortDirection,
                        SortField = sortField,
                        GetOnlyCurrentPage = getOnlyCurrentPage,
                    });
            return Ok(result);
        }
        catch (ArgumentException)
        {
            return BadRequest();
        }
    }

    /// <summary>
    /// Pauses the instance with the specified ID.
    /// </summary>
    /// <param name="instanceId">The ID of the instance to pause.</param>
    /// <returns>An <see cref="IActionResult"/> indicating the result of the operation.</returns>
    [HttpPost("{instanceId}/pause")]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<IActionResult> PauseInstance(int instanceId)
    {
        // Check if the job instance is in the work tracker, if it is not, terminate the job
        if (!this.workTracker.IsJobInstanceTracked(instanceId))
        {
            // Terminate the job if it is not in the work tracker
            await this.workCoordinator.TerminateOutOfSyncJobAsync(instanceId);
            return this.BadRequest("Invalid instance Id or instance is not in a terminatable status.");
        }

        try
        {
            var allowedAccess = await this.userService
                .IsUserAllowedToAccessBotflowInstance(instanceId, User.Identity!.Name!);

            if (!allowedAccess)
            {
                return this.Forbid();
            }
        }
        catch (NotFoundException)
        {
            return this.NotFound("Instance does not exist.");
        }
        catch (ArgumentOutOfRangeException)
        {
            return this.BadRequest("Invalid instance id.");
        }

        try
        {
            await this.workCoordinator.PauseJobInstanceAsync(instanceId);
        }
        catch (InvalidOperationException exception)
        {
            return this.BadRequest(exception.Message);
        }

        // Log the audit event
        await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.InstancePaused,
            DetailOne = $"InstanceId: {instanceId}",
            IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = User.Identity.Name,
        });

        return Ok();
    }

    /// <summary>
    /// Resumes the specified instance.
    /// </summary>
    /// <param name="instanceId">The ID of the instance to resume.</param>
    /// <returns>An <see cref="IActionResult"/> representing the result of the operation.</returns>
    [HttpPost("{instanceId}/resume")]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<IActionResult> ResumeInstance(int instanceId)
    {
        if (!this.workTracker.IsJobInstanceTracked(instanceId))
        {
            // Completed or failed jobs should not be resumable
            return this.BadRequest("Invalid instance Id or instance is not in a resumable status.");
        }

        try
        {
            var allowedAccess = await this.userService
                .IsUserAllowedToAccessBotflowInstance(instanceId, User.Identity!.Name!);

            if (!allowedAccess)
            {
                return this.Forbid();
            }
        }
        catch (NotFoundException)
        {
            return this.NotFound("Instance does not exist.");
        }
        catch (ArgumentOutOfRangeException)
        {
            return this.BadRequest("Invalid instance id.");
        }

        try
        {
            await this.workCoordinator.ContinueJobInstanceAsync(instanceId);
        }
        catch (InvalidOperationException exception)
        {
            return this.BadRequest(exception.Message);
        }

        await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.InstanceResumed,
            DetailOne = $"InstanceId: {instanceId}",
            IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = User.Identity.Name,
        });
        return Ok();
    }

    [HttpPost("{instanceId}/terminate")]
    [Authorize(Policy = "Enabled")]
    [ProducesResponseType(200)]
    [ProducesResponseType(400)]
    [ProducesResponseType(403)]
    public async Task<IActionResult> TerminateInstance(int instanceId)
    {
        // Check if the job instance is in the work tracker, if it is not, terminate the job
        if (!this.workTracker.IsJobInstanceTracked(instanceId))
        {
            // Terminate the job if it is not in the work tracker
            await this.workCoordinator.TerminateOutOfSyncJobAsync(instanceId);
            return this.BadRequest("Invalid instance Id or instance is not in a terminatable status.");
        }

        try
        {
            var allowedAccess = await this.userService
                .IsUserAllowedToAccessBotflowInstance(instanceId, User.Identity!.Name!);

            if (!allowedAccess)
            {
                return this.Forbid();
            }
        }
        catch (NotFoundException)
        {
            return this.NotFound("Instance does not exist.");
        }
        catch (ArgumentOutOfRangeException)
        {
            return this.BadRequest("Invalid instance id.");
        }

        try
        {
            var instanceStatus = this.workTracker.GetJobInstanceStatus(instanceId);

            // A paused instance can be terminated directly
            if (instanceStatus != QueuedJobInstanceStatus.Paused)
            {
                // First, the instance has to be paused before terminating it
                await this.workCoordinator.PauseJobInstanceAsync(instanceId);

                // Then the terminate action can be called
                await this.workCoordinator.TerminateJobInstanceAsync(instanceId);
            }
            else
            {
                await this.workCoordinator.TerminateJobInstanceAsync(instanceId);
            }
        }
        catch (InvalidOperationException exception)
        {
            return this.BadRequest(exception.Message);
        }

        await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.InstanceTerminated,
            DetailOne = $"InstanceId: {instanceId}",
            IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = User.Identity.Name,
        });
        return Ok();
    }

    /// <summary>
    /// Retrieves the instance with the specified ID.
    /// </summary>
    /// <param name="instanceId">The ID of the instance.</param>
    /// <param name="hasDataset">A flag indicating whether to include the dataset in the instance.</param>
    /// <returns>The instance with the specified ID.</returns>
    [HttpGet("{instanceId}")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    public async Task<ActionResult<InstanceDto>> GetInstanceById(int instanceId, [FromQuery] bool hasDataset)
    {
        try
        {
            var result = await this.instanceService.GetInstance(instanceId, hasDataset);
            return Ok(result);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
    }

    /// <summary>
    /// Retrieves a page of instance activities.
    /// </summary>
    /// <param name="instanceId">The ID of the instance.</param>
    /// <param name="page">The page number.</param>
    /// <param name="pageSize">The number of items per page.</param>
    /// <param name="sortField">The field to sort the activities by.</param>
    /// <param name="sortDirection">The sort direction.</param>
    /// <param name="getOnlyCurrentPage">Specifies whether to retrieve only the current page.</param>
    /// <returns>An <see cref="InstanceActivityPageResultDto"/> representing the page of instance activities.</returns>
    [HttpGet("{instanceId}/activities")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<InstanceActivityPageResultDto>> GetInstanceActivities(
        int instanceId,
        [FromQuery] int page,
        [FromQuery] int pageSize,
        [FromQuery] string sortField,
        [FromQuery] string sortDirection,
        [FromQuery] bool getOnlyCurrentPage)
    {
        try
        {
            var requestDto = new InstanceActivityPageDto
            {
                InstanceId = instanceId,
                Page = page,
                PageSize = pageSize,
                SortField = sortField,
                SortDirection = sortDirection,
                GetOnlyCurrentPage = getOnlyCurrentPage,
            };
            var result = await this.instanceActivityService.GetInstanceActivities(requestDto);
            return Ok(result);
        }
        catch (ArgumentException)
        {
            return BadRequest();
        }
        catch (InvalidOperationException)
        {
            return BadRequest();
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
    }

    /// <summary>
    /// Retrieves the detail of an instance by its ID.
    /// </summary>
    /// <param name="instanceId">The ID of the instance.</param>
    /// <param name="hasDataset">A flag indicating whether the instance has a dataset.</param>
    /// <returns>The detail of the instance.</returns>
    [HttpGet("{instanceId}/detail")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    public async Task<ActionResult<InstanceDetailDto>> GetInstanceDetailById(
        int instanceId,
        [FromQuery] bool hasDataset)
    {
        try
        {
            var result = await this.instanceService.GetInstanceDetail(instanceId, hasDataset);
            return Ok(result);
        }
        catch (NotFoundException)
        {
            return NotFound();
        }
    }

    [HttpGet("{instanceId}/input")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult> GetInstanceInputById(int instanceId)
    {
        try
        {
            var (input, datasetName) = await this.instanceService.GetInstanceData(instanceId, isInput: true);
            var contentBytes = Encoding.UTF8.GetBytes(input);
            return new FileContentResult(contentBytes, "text/csv") { FileDownloadName = datasetName };
        }
        catch (InvalidOperationException exception)
        {
            return BadRequest(exception.Message);
        }
        catch (NotFoundException exception)
        {
            return NotFound($"{exception.Message}");
        }
    }

    [HttpGet("{instanceId}/output")]
    [Authorize(Policy = "DesignerOrAdmin")]
    [ProducesResponseType(200)]
    [ProducesResponseType(400)]
    [ProducesResponseType(404)]
    public async Task<ActionResult> GetInstanceOutputById(int instanceId)
    {
        try
        {
            var (output, datasetName) = await this.instanceService.GetInstanceData(instanceId, isInput: false);
            var contentBytes = Encoding.UTF8.GetBytes(output);
            return new FileContentResult(contentBytes, "text/csv") { FileDownloadName = datasetName };
        }
        catch (InvalidOperationException exception)
        {
            return BadRequest(exception.Message);
        }
        catch (NotFoundException exception)
        {
            return NotFound($"{exception.Message}");
        }
    }
}
