/*
 * API endpoint at GET api/validate that returns build version information as JSON and is hidden
 * from Swagger.
 */
using Autofac;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Models.ViewModels;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace FoxCentral.Web.Api
{
    /// <summary>
    /// Both authorization attributes apply, so a caller needs a valid license and the Administrator
    /// policy; failing either stops the request before Validate runs.
    /// </summary>
    [Produces("application/json")]
    [Route("api/validate")]
    [ApiController]
    [Authorize(Policy = "ValidLicense")]
    [Authorize(Policy = "Administrator")]
    [ApiExplorerSettings(IgnoreApi = true)] // Exclude these from Swagger documentation
    public class ValidationController : ControllerBase
    {
        private readonly BuildSettings buildSettings;

        public ValidationController(BuildSettings buildSettings)
        {
            this.buildSettings = buildSettings;
        }

        [HttpGet]
        [ProducesResponseType(200)]
        public ActionResult<VersionInfoViewModel> Validate()
        {
            var result = new VersionInfoViewModel(buildSettings);
            return Ok(result);
        }
    }
}
