/*
 * Answers ping requests with the build version. When a machine name is given, it first looks up
 * the bot registered for that machine and the authenticated user, and refuses bots that are
 * awaiting access or disabled. It then reads the licensing model from the edition features and,
 * under Consumption, rejects bots older than 18.0.0.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.Bots;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Cors;
using Microsoft.AspNetCore.Mvc;
using System;
using System.Collections.Generic;
using System.Linq;

namespace FoxCentral.Web.Api
{
    [Route("api/ping")]
    [ApiController]
    [Produces("application/json")]
    public class PingController : ControllerBase
    {
        private readonly BuildSettings buildSettings;
        private readonly FoxCentralContext dbContext;

        public PingController(BuildSettings buildSettings, FoxCentralContext dbContext, IBotService botService)
        {
            this.buildSettings = buildSettings ?? throw new ArgumentNullException(nameof(buildSettings));
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
        }

        [HttpGet]
        [EnableCors("PingPolicy")]
        public IActionResult Get(Version botVersion = null, string machineName = "")
        {
            try
            {
                // With the default empty machine name, all bot checks are skipped. A
                // whitespace-only name such as "  " enters this block and, once a username is
                // found, gets the 400 below.
                if (machineName != "")
                {
                    var username = User.Identity?.Name;
                    if (string.IsNullOrWhiteSpace(username))
                    {
                        return BadRequest(new { Error = "Authenticated username could not be determined." });
                    }

                    if (string.IsNullOrWhiteSpace(machineName))
                    {
                        return BadRequest(new { Error = "Machine name must be provided." });
                    }

                    var botHasMachineNameWithActivityQuery = new BotHasMachineNameSpecification(new List<string> { machineName });
                    var botHasUsernameWithActivityQuery = new BotHasUsernameSpecification(username);
                    // Takes the first bot matching both the machine name and the username; an
                    // unknown bot still gets 200, with CanBypass false.
                    var bot = dbContext.BotsWithActivity
                        .Where(botHasMachineNameWithActivityQuery)
                        .Where(botHasUsernameWithActivityQuery)
                        .FirstOrDefault();

                    if (bot == null)
                    {
                        return Ok(new
                        {
                            Version = buildSettings.BuildVersion,
                            CanBypass = false
                        });
                    }

                    // Pending access is checked before the enabled state, so a bot that is both
                    // pending and disabled gets 401, not 403.
                    if (bot.AccessRequested)
                    {
                        return Unauthorized(new { Error = "Bot has not been granted access to RPAC CENTRAL." });
                    }

                    if (!bot.Enabled)
                    {
                        return StatusCode(403, new { Error = "Bot has been disabled in RPA Central" });
                    }
                }

                // A missing feature row or a non-numeric value falls back to Task. Any integer is
                // cast without checking that it is a defined LicensingModel.
                var licensingModelFeature = dbContext.EditionFeatures.FirstOrDefault(x => (int)x.FeatureId == 10000);
                LicensingModel licensingModel = licensingModelFeature != null && int.TryParse(licensingModelFeature.FeatureValue, out var licensingModelId)
                    ? (LicensingModel)licensingModelId
                    : LicensingModel.Task;
                if (licensingModel == LicensingModel.Consumption)
                {
                    // System.Version treats a missing build component as lower, so 18.0 is less
                    // than 18.0.0 and is rejected, while 18.0.0 and 18.1 pass.
                    if (botVersion == null || botVersion < new Version(18, 0, 0))
                    {
                        return BadRequest(new { Error = $"Bot version is incompatible with the current licensing model. Version 18.0.0 or higher is required." });
                    }
                }

                return Ok(new
                {
                    Version = buildSettings.BuildVersion
                });
            }
            catch (Exception ex)
            {
                // Only a generic message is returned; the exception details stay out of the
                // response.
                return StatusCode(500, new
                {
                    Error = "An unexpected error occurred while processing the request."
                });
            }
        }
    }
}
