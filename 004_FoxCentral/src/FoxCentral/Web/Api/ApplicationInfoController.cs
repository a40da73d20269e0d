/*
 * Exposes endpoints under api/applicationinfo that pass each request to the injected application
 * info service and turn its results or exceptions into status codes. The read endpoint returns the
 * service result as JSON. The two Administrator-only operations map an ArgumentException to 400
 * with the exception message, and the retention setting maps an InvalidOperationException the same
 * way. Notification acknowledgement rejects a missing or empty id list before the service is ever
 * called.
 */
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Cytemex.Analytics.Services.Common.Attributes;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace FoxCentral.Web.Api
{
    [Route("api/applicationinfo")]
    [ApiController]
    [Produces("application/json")]
    [ExcludeFromCodeCoverage]
    public class ApplicationInfoController : ControllerBase
    {
        private readonly IApplicationInfoService applicationInfoService;

        public ApplicationInfoController(IApplicationInfoService applicationInfoService)
        {
            // Construction fails at once, rather than at the first request, if dependency
            // injection supplies no service.
            this.applicationInfoService = applicationInfoService ?? throw new ArgumentNullException(nameof(applicationInfoService));
        }

        [HttpGet]
        [ProducesResponseType(StatusCodes.Status200OK)]
        public async Task<ActionResult<ApplicationInfoDto>> Get()
        {
            // The only input passed to the service is the signed-in user's name, read from the
            // request principal.
            var applicationInfo = await this.applicationInfoService.GetApplicationInfoAsync(this.User.Identity.Name);

            return this.Ok(applicationInfo);
        }

        [HttpPost("validate-sql-connections")]
        [Authorize(Policy = "Administrator")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        public async Task<ActionResult<SqlConnectionTestResultDto>> ValidateSqlConnections([FromBody] SqlConnectionDto sqlConnectionDto)
        {
            try
            {
                var sqlConnectionTestResults = await this.applicationInfoService.ValidateSqlConnection(sqlConnectionDto);

                return this.Ok(sqlConnectionTestResults);
            }
            catch (ArgumentException exception)
            {
                // Argument errors from the service become 400 with their message as the body. Any
                // other exception type propagates out of the action.
                return this.BadRequest(exception.Message);
            }
        }

        [HttpPut("set-audit-log-retention-period")]
        [Authorize(Policy = "Administrator")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        public async Task<ActionResult> SetAuditLogRetentionPeriod([FromBody] AuditLogSettingsDto auditLogSettings)
        {
            try
            {
                // Only RetentionPeriod is forwarded from the body. Argument failures and
                // invalid-operation failures from the service both produce the same kind of 400
                // response.
                await applicationInfoService.SetAuditLogRetentionPeriod(auditLogSettings.RetentionPeriod);

                return this.Ok();
            }
            catch (ArgumentException exception)
            {
                return this.BadRequest(exception.Message);
            }
            catch (InvalidOperationException exception)
            {
                return this.BadRequest(exception.Message);
            }
        }

        [HttpPost("acknowledge-notifications")]
        public async Task<IActionResult> AcknowledgeNotifications([FromBody] List<int> notificationIds)
        {
            // A null or empty list is rejected here, so the service never receives nothing to
            // acknowledge; for example, a body of [] returns 400.
            if (notificationIds == null || notificationIds.Count == 0)
            {
                return BadRequest("No notification ids were supplied.");
            }

            await this.applicationInfoService.AcknowledgeNotificationsAsync(notificationIds);

            // Success returns 204 with no body, while the other actions in this controller return
            // 200.
            return NoContent();
        }
    }
}
