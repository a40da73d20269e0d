/*
 * Serves HTTP endpoints for listing, inspecting, enabling, resetting, deleting, updating and
 * granting access to bots, plus bot role license metrics, name validation and installer download.
 * The class-level ValidLicense policy covers every action, and every action except the metrics one
 * adds an Enabled or DesignerOrAdmin policy. Most actions hand the work to IBotService and map
 * NotFoundException to 404 and argument or invalid-operation exceptions to 400. Reset works
 * differently: it loads the bot straight from FoxCentralContext, clears the work coordinator's
 * tracking state, and pushes a reset event through the connection lookup service when the bot is
 * enabled and connected. Only enable and reset write audit events.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications.Bots;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Web.Coordinators;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Services;
using FoxCentral.Web.SignalR;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.Api
{
    [Produces("application/json")]
    [Route("api/bots")]
    [ApiController]
    [Authorize(Policy = "ValidLicense")]
    [ExcludeFromCodeCoverage]
    public class BotsController : ControllerBase
    {
        private readonly FoxCentralContext rpaContext;
        private readonly IBotConnectionLookupService connectionLookupService;
        private readonly IWorkCoordinator workCoordinator;
        private readonly IBotService botService;
        private readonly IAuditLogService auditLogService;
        public BotsController(FoxCentralContext rpaContext, IBotConnectionLookupService connectionLookupService, IWorkCoordinator workCoordinator, IBotService botService, IAuditLogService auditLogService)
        {
            // Null dependencies fail at construction, not on the first request that uses them.
            this.rpaContext = rpaContext ?? throw new ArgumentNullException(nameof(rpaContext));
            this.connectionLookupService = connectionLookupService ?? throw new ArgumentNullException(nameof(connectionLookupService));
            this.workCoordinator = workCoordinator ?? throw new ArgumentNullException(nameof(workCoordinator));
            this.botService = botService ?? throw new ArgumentNullException(nameof(botService));
            this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
        }

        [HttpGet]
        [Authorize(Policy = "Enabled")]
        [ProducesResponseType(200)]
        public async Task<ActionResult<IReadOnlyList<RpaBotDto>>> Get()
        {
            var rpaBots = await botService.GetBots();

            return Ok(rpaBots);
        }

        [HttpGet("detail")]
        [Authorize(Policy = "Enabled")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<ActionResult<RpaBotDto>> GetBot([FromQuery] string machineName)
        {
            try
            {
                // The caller's name can be null when there is no identity, and an
                // ArgumentNullException from the service becomes a 400 whose message covers both
                // inputs.
                var result = await botService.GetBot(machineName, User.Identity?.Name);
                return Ok(result);
            }
            catch (NotFoundException)
            {
                return NotFound();
            }
            catch (ArgumentNullException)
            {
                return BadRequest("Invalid machine name or user name.");
            }
        }

        [HttpPut("{botId}/enable")]
        [Authorize(Policy = "DesignerOrAdmin")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<IActionResult> EnableBot(int botId, [FromQuery] bool enabled)
        {
            try
            {
                // Only NotFoundException is caught here, and the audit below runs only after the
                // change has succeeded.
                await botService.EnableBot(botId, enabled);
            }
            catch (NotFoundException)
            {
                return NotFound();
            }

            await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = enabled ? AuditLogEventKind.BotEnabled : AuditLogEventKind.BotDisabled,
                DetailOne = $"BotId: {botId} BotName: {(await this.botService.GetBotById(botId)).Name}",
                IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = this.User.Identity?.Name
            });
            return Ok();
        }

        [HttpPost("{botId}/reset")]
        [Authorize(Policy = "DesignerOrAdmin")]
        [ProducesResponseType(202)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<IActionResult> ResetBot(int botId)
        {
            var specification = new BotHasIdSpecification(botId);
            Bot bot;
            try
            {
                // The specification is the query predicate, and an ArgumentOutOfRangeException
                // raised while the query runs becomes a 400. Building the specification sits
                // outside the try, so exceptions from that step are not mapped.
                bot = await rpaContext.Bots.FirstOrDefaultAsync(specification);
            }
            catch (ArgumentOutOfRangeException)
            {
                return BadRequest("Invalid bot identifier");
            }

            // A missing bot returns 404 before any tracking state is touched.
            if (bot == null)
            {
                return NotFound();
            }

            // Tracking state is cleared for every bot that is found, whether or not it is enabled
            // or connected; only the event below depends on those two conditions.
            await this.workCoordinator.ResetBotTrackingState(botId);

            // Short-circuit evaluation means a disabled bot is never checked for a connection. The
            // connection is looked up by user name plus machine name.
            if (bot.Enabled && this.connectionLookupService.BotConnected(bot.UserName, bot.MachineName))
            {
                this.connectionLookupService.SendResetBotEvent(bot.UserName, bot.MachineName);
            }

            await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
            {
                AuditLogKind = AuditLogEventKind.BotReset,
                DetailOne = $"BotId: {botId} BotName: {(await this.botService.GetBotById(botId)).Name}",
                IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
                Username = this.User.Identity?.Name
            });

            // Returns 202 whether or not a reset event was sent.
            return Accepted();
        }


        [HttpDelete("{botId}")]
        [Authorize(Policy = "DesignerOrAdmin")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<IActionResult> DeleteBot(int botId)
        {
            try
            {
                // Returns no audit event and no body: 404 for an unknown bot, 400 for an invalid
                // operation, 200 on success.
                await botService.DeleteBot(botId);
            }
            catch (NotFoundException)
            {
                return NotFound();
            }
            catch (InvalidOperationException)
            {
                return BadRequest();
            }
            return Ok();
        }

        [HttpPut]
        [Authorize(Policy = "DesignerOrAdmin")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<IActionResult> UpdateBot(UpdateBotDto toBeUpdatedBot)
        {
            try
            {
                await botService.UpdateBot(toBeUpdatedBot);
            }
            catch (NotFoundException)
            {
                return NotFound();
            }
            catch (Exception ex) when (ex is ArgumentOutOfRangeException || ex is InvalidOperationException)
            {
                return BadRequest();
            }
            return Ok();
        }

        [HttpPut("Botrole")]
        [Authorize(Policy = "DesignerOrAdmin")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<IActionResult> UpdateBotRole([FromBody] UpdateBotRoleDto objBotRole)
        {
            try
            {
                await botService.UpdateBotRole(objBotRole);
            }
            catch (NotFoundException)
            {
                return NotFound();
            }
            catch (BotRoleLicenseLimitException ex)
            {
                return BadRequest(new { message = ex.Message, roleType = ex.RoleType, limit = ex.Limit });
            }
            catch (Exception ex) when (ex is ArgumentOutOfRangeException || ex is InvalidOperationException)
            {
                // Unlike UpdateBot's empty 400, this one carries the exception message.
                return BadRequest(new { message = ex.Message });
            }

            return Ok();
        }

        [HttpGet("botrole/metrics")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        public async Task<IActionResult> GetBotRoleLicenseMetrics()
        {
            var metrics = await botService.GetBotRoleLicenseMetrics();

            // A null result from the service becomes 404. This is the only action gated by
            // ValidLicense alone.
            if (metrics == null)
            {
                return NotFound();
            }

            return Ok(metrics);
        }

        [HttpPut("grant-access")]
        [Authorize(Policy = "DesignerOrAdmin")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<IActionResult> GrantBotAccess(UpdateBotDto toBeGrantedAccessBot)
        {
            try
            {
                // Takes the same DTO type as UpdateBot and maps errors the same way, with empty
                // bodies.
                await botService.GrantBotAccess(toBeGrantedAccessBot);
            }
            catch (NotFoundException)
            {
                return NotFound();
            }
            catch (Exception ex) when (ex is ArgumentOutOfRangeException || ex is InvalidOperationException)
            {
                return BadRequest();
            }
            return Ok();
        }

        [HttpGet("download")]
        [Authorize(Policy = "Enabled")]
        public async Task DownloadBot()
        {
            // The service writes the installer straight into the response. The action returns a
            // plain Task, so the status and body are whatever the service writes.
            await botService.DownloadBotMsi(Response);
        }

        [HttpGet("available")]
        [Authorize(Policy = "Enabled")]
        [ProducesResponseType(200)]
        public async Task<ActionResult<IReadOnlyList<RpaBotDto>>> GetBotEditionBots()
        {
            // The caller's name is passed so the service can choose which bots to return; it is
            // null when there is no identity.
            var result = await botService.GetBotEditionBots(User.Identity?.Name);
            return Ok(result);
        }

        [HttpPost("validate-name")]
        [Authorize(Policy = "Enabled")]
        [ProducesResponseType(200)]
        [ProducesResponseType(400)]
        public async Task<IActionResult> ValidateBotName([FromBody] string botName)
        {
            try
            {
                // A false result and an ArgumentNullException give the same 400 message, so a
                // client cannot tell a missing name from a rejected one.
                var isValid = await botService.ValidateBotName(botName);
                if (isValid)
                {
                    return Ok();
                }

                return BadRequest("Invalid bot name.");
            }
            catch (ArgumentNullException)
            {
                return BadRequest("Invalid bot name.");
            }
        }

        [HttpGet("{botId}/get-jobbotflow-counts")]
        [Authorize(Policy = "DesignerOrAdmin")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        public async Task<ActionResult<BotBotflowAssociationCountDto>> GetJobBotflowsAssociationCounts(int botId, [FromQuery] bool includeOnlyPublishedBotflows)
        {
            try
            {
                // The flag is passed through unchanged, so the service decides whether the counts
                // include unpublished botflows.
                var result = await botService.GetBotflowAssociationCounts(botId, includeOnlyPublishedBotflows);
                return Ok(result);
            }
            catch (NotFoundException)
            {
                return NotFound();
            }
        }
    }
}
