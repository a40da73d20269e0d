/*
 * Receives audit log events posted by clients and serves the whole audit log as a CSV download,
 * handing both tasks to the audit log service. Each action needs the class-level ValidLicense
 * policy plus its own Enabled or Administrator policy.
 */
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using System.Threading.Tasks;

namespace FoxCentral.Web.Api
{
    [Route("api/auditlog")]
    [ApiController]
    [Produces("application/json")]
    [Authorize(Policy = "ValidLicense")]
    [ExcludeFromCodeCoverage]
    public class AuditLogController : ControllerBase
    {
        private readonly IAuditLogService auditLogService;

        public AuditLogController(IAuditLogService auditLogService)
        {
            this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
        }

        [HttpPost]
        [Authorize(Policy = "Enabled")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        public async Task<ActionResult> SaveAuditLogEvent([FromBody] AuditLogEventDto auditLogEventDto)
        {
            try
            {
                // The caller's remote IP address and user name are sent along with the event.
                // Either may be null, because both are read through null-conditional access.
                await auditLogService.SaveLogEventSentFromClient(auditLogEventDto, this.HttpContext.Connection.RemoteIpAddress?.ToString(), this.User.Identity?.Name);

                return this.Ok();
            }
            catch (ArgumentException exception)
            {
                // Validation failures raised as ArgumentException become 400 with the exception
                // message.
                return this.BadRequest(exception.Message);
            }
        }

        [HttpGet("download")]
        [Authorize(Policy = "Administrator")]
        public async Task<ActionResult> DownloadAuditLog()
        {
            try
            {
                string auditLogString = await this.auditLogService.DownloadAuditLog();

                // The service returns the CSV as a single string, which is encoded to UTF-8 bytes
                // for the file response.
                byte[] auditLogBytes = Encoding.UTF8.GetBytes(auditLogString);

                // The download name embeds the server's local date and time in current-culture
                // short-date and long-time formats. Each DateTime.Now call reads the clock
                // separately.
                return new FileContentResult(auditLogBytes, "text/csv") { FileDownloadName = @$"RPA Audit Log {DateTime.Now.ToShortDateString()}_{DateTime.Now.ToLongTimeString()}.csv" };
            }
            catch (InvalidOperationException exception)
            {
                // An InvalidOperationException from the service produces 400 instead of a file.
                return this.BadRequest(exception.Message);
            }
        }
    }
}
