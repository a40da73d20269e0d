/*
 * Serves HTTP endpoints for listing, reading, saving, restoring and deleting saved versions of a
 * botflow, and each action requires the ValidLicense policy. Each action hands the work to
 * IBotflowVersionService and, where it catches them, turns NotFoundException into 404 and
 * InvalidOperationException into 400. The three actions that change data (delete, restore, save)
 * then write an audit event through IAuditLogService with the caller's name and remote IP. That
 * event is written only after the service call returns, so a change that throws leaves no audit
 * entry.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using System.Diagnostics.CodeAnalysis;

namespace FoxCentral.Web.Api;

[Produces("application/json")]
[Route("api/botflow-versions")]
[ApiController]
[ExcludeFromCodeCoverage]
public class BotflowVersionsController : ControllerBase
{
    private readonly IBotflowVersionService botflowVersionService;
    private readonly IAuditLogService auditLogService;

    public BotflowVersionsController(IBotflowVersionService botflowVersionService, IAuditLogService auditLogService)
    {
        // Null dependencies fail at construction, so a misconfigured container is caught before
        // any request runs.
        this.botflowVersionService = botflowVersionService ?? throw new System.ArgumentNullException(nameof(botflowVersionService));
        this.auditLogService = auditLogService ?? throw new System.ArgumentNullException(nameof(auditLogService));
    }

    [HttpDelete("{versionId}")]
    [Authorize(Policy = "ValidLicense")]
    [ProducesResponseType(204)]
    public async Task<IActionResult> DeleteBotflowVersion(int versionId)
    {
        var userName = this.User.Identity.Name;
        // Nothing is caught here, so any exception from the service leaves the action and the
        // audit event below is not written.
        await this.botflowVersionService.DeleteVersion(versionId);
        await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
            AuditLogKind = AuditLogEventKind.BotflowVersionDeleted,
            DetailOne = $"Deleted VersionId: {versionId}",
            DetailTwo = "Deleted by: " + userName,
            IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = userName
        });
        return NoContent();
    }

    [HttpGet("versionInformation/{botflowId}")]
    [Authorize(Policy = "ValidLicense")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    public async Task<ActionResult<BotflowVersionInfoViewModel>> GetVersionInfromation(int botflowId)
    {
        try
        {
            var versionsInfo = await this.botflowVersionService.GetVersionInformation(botflowId);
            // The view model converts implicitly to ActionResult, which gives a 200 with it as the
            // body.
            return versionsInfo;
        }
        catch (NotFoundException e)
        {
            return NotFound(e.Message);
        }
    }

    [HttpGet("{botflowId}")]
    [Authorize(Policy = "ValidLicense")]
    [ProducesResponseType(200)]
    public async Task<ActionResult<List<BotflowVersionViewModel>>> GetVersions(int botflowId)
    {
        // No not-found mapping here, so whatever the service returns, including an empty list, is
        // sent as 200.
        var result = await this.botflowVersionService.GetVersionsByBotflowId(botflowId);
        return Ok(result);
    }

    [HttpPost("restore/{versionId}")]
    [Authorize(Policy = "ValidLicense")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<BotflowVersionViewModel>> RestoreVersion(int versionId)
    {
        try
        {
            var userName = this.User.Identity.Name;
            // The audit call shares this try block, so exceptions of the caught types thrown by it
            // are mapped to 404 or 400 in the same way as those from the restore.
            var result = await this.botflowVersionService.RestoreVersion(versionId, userName);
            await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowVersionRestored,
                DetailOne = $"Restored from VersionId: {versionId}",
                DetailTwo = "Restored by: " + userName,
                IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = userName
            });
            return Ok(result);
        }
        catch (NotFoundException e)
        {
            return NotFound(e.Message);
        }
        catch (System.InvalidOperationException e)
        {
            return BadRequest(e.Message);
        }
    }

    [HttpGet("version/{versionId}")]
    [Authorize(Policy = "ValidLicense")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    public async Task<ActionResult<BotflowVersionViewModel>> GetVersionById(int versionId)
    {
        try
        {
            var result = await this.botflowVersionService.GetVersionById(versionId);
            return Ok(result);
        }
        catch (NotFoundException e)
        {
            return NotFound(e.Message);
        }
    }

    [HttpPost("save")]
    [Authorize(Policy = "ValidLicense")]
    [ProducesResponseType(201)]
    [ProducesResponseType(400)]
    public async Task<ActionResult<BotflowVersionViewModel>> SaveVersion([FromBody] SaveBotflowVersionDto saveDto)
    {
        // Rejects a missing body or non-positive ids before the service is called; for example
        // ProjectId 0 gives 400. VersionNumber is not checked here.
        if (saveDto == null || saveDto.ProjectId <= 0 || saveDto.ContentId <= 0)
        {
            return BadRequest("Invalid save request.");
        }

        try
        {
            var userName = this.User.Identity.Name;
            var version = await this.botflowVersionService.SaveNewVersion(saveDto, userName);
            await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotflowVersionSaved,
                DetailOne = $"ProjectId: {saveDto.ProjectId}, VersionNumber: {saveDto.VersionNumber}, ContentId: {saveDto.ContentId}",
                DetailTwo = "Description: " + saveDto.VersionComment,
                IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = userName
            });
            // Returns 201 with a Location header built from GetVersionById's route; for example
            // version.Id 42 points at api/botflow-versions/version/42.
            return CreatedAtAction(nameof(this.GetVersionById), new { versionId = version.Id }, version);
        }
        catch (System.InvalidOperationException e)
        {
            return BadRequest(e.Message);
        }
    }
}
