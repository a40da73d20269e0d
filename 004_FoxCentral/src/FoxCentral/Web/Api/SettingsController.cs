/*
 * Serves HTTP endpoints that read or change single fields of the settings row whose key is 1,
 * through the Entity Framework context. Each action loads that row with FindAsync(1) and returns
 * 404 if it is absent. Otherwise a getter returns one field, and a setter assigns it and calls
 * SaveChangesAsync. Any exception is logged and answered with a generic 500 message.
 * UpdateAllowConcurrentInstances does more: when the flag is turned off, it also clears
 * AllowMultipleBotflowInstances on every Projects row with raw SQL, using quoted identifiers on
 * PostgreSQL.
 */
using FoxCentral.Infrastructure.DAL;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using System.Diagnostics.CodeAnalysis;

namespace FoxCentral.Web.Api
{
    /// <summary>
    /// Operations regarding settings
    /// </summary>
    [ApiController]
    [Produces("application/json")]
    [Route("api/settings")]
    [ExcludeFromCodeCoverage]
    public class SettingsController : ControllerBase
    {
        /// <summary>
        /// Every action reads and writes the settings row through this context; it is stored as
        /// given, without a null check.
        /// </summary>
        private readonly FoxCentralContext mireNixContext;
        /// <summary>
        /// Written to only in the catch blocks and in the informational and error messages of
        /// UpdateAllowConcurrentInstances.
        /// </summary>
        private readonly ILogger<CredentialsController> logger;
        private readonly FoxCentral.Web.Services.IAuditLogService auditLogService;

        /// <summary>
        /// SettingsController constructor
        /// </summary>
        /// <param name="loggerFactory">ILoggerFactory type that provides optimized delegates for Adding log entries.</param>
        public SettingsController(FoxCentralContext mireNixContext, ILoggerFactory loggerFactory)
        {
            this.mireNixContext = mireNixContext;
            // Checks the factory before CreateLogger is called on it, so a missing factory fails
            // with ArgumentNullException rather than NullReferenceException.
            _ = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            logger = loggerFactory.CreateLogger<CredentialsController>();

        }

        [HttpGet("GetAllowDesignerAccessToRPAC")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status500InternalServerError)]
        public async Task<ActionResult<bool>> GetAllowDesignerAccessToRPAC()
        {
            // The lookup sits inside the try so that database errors become a logged 500 rather
            // than an unhandled exception.
            try
            {
                // FindAsync looks up by primary key, so all settings live in the single row with
                // key 1.
                var settings = await mireNixContext.Settings.FindAsync(1);


                // A missing row is reported as 404, not created, so the row must already exist for
                // any getter or setter here to work.
                if (settings == null)
                {
                    return NotFound("Settings record not found.");
                }

                return Ok(settings.AllowDesignerAccessToRPAC);

            }
            catch (Exception e)
            {
                // Interpolating the exception writes its full ToString, stack trace included, to
                // the log; the client only gets the fixed message.
                logger.LogError($"The following error occurred while retrieving the settings. : {e}");
                return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving the settings value.");
            }
        }

        [HttpPut("SetAllowDesignerAccessToRPAC")]
        [ProducesResponseType(StatusCodes.Status204NoContent)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status500InternalServerError)]
        public async Task<IActionResult> SetAllowDesignerAccessToRPAC([FromBody] bool allowDesignerAccessToRPAC)
        {
            try
            {
                var settings = await mireNixContext.Settings.FindAsync(1);

                if (settings == null)
                {
                    return NotFound("Settings record not found.");
                }

                // The entity is tracked from FindAsync, so change tracking marks this assignment
                // and SaveChangesAsync writes only the changed column.
                settings.AllowDesignerAccessToRPAC = allowDesignerAccessToRPAC;
                await mireNixContext.SaveChangesAsync();

                // Answers 200 with a message object, not an empty body.
                return Ok(new { message = "AllowDesignerAccessToRPAC updated successfully." });
            }
            catch (Exception e)
            {
                logger.LogError($"The following error occurred while updating AllowDesignerAccessToRPAC: {e}");
                return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while updating the settings.");
            }
        }

        [HttpGet("GetMaxBotflowVersions")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status500InternalServerError)]
        public async Task<ActionResult<bool>> GetMaxBotflowVersions()
        {
            try
            {
                var settings = await mireNixContext.Settings.FindAsync(1);


                if (settings == null)
                {
                    return NotFound("Settings record not found.");
                }

                // Returns the stored integer limit as the response value.
                return Ok(settings.MaxBotflowVersions);

            }
            catch (Exception e)
            {
                logger.LogError($"The following error occurred while retrieving the settings. : {e}");
                return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving the settings value.");
            }
        }

        [HttpPut("SetMaxBotflowVersions")]
        [ProducesResponseType(StatusCodes.Status204NoContent)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status500InternalServerError)]
        public async Task<IActionResult> SetMaxBotfolwVersions([FromBody] string MaxBotflowVersions)
        {
            try
            {
                var settings = await mireNixContext.Settings.FindAsync(1);

                if (settings == null)
                {
                    return NotFound("Settings record not found.");
                }
                // When TryParse fails, it sets the out value to 0, so a body of "abc", an empty or
                // null string, or an overflowing "99999999999" stores 0; "12" stores 12.
                var maxBotflowVersions = 0;
                int.TryParse(MaxBotflowVersions, out maxBotflowVersions);

                settings.MaxBotflowVersions = maxBotflowVersions;
                await mireNixContext.SaveChangesAsync();

                return Ok(new { message = "MaxBotflowVersions updated successfully." });
            }
            catch (Exception e)
            {
                logger.LogError($"The following error occurred while updating settings.MaxBotflowVersions: {e}");
                return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while updating the settings.");
            }
        }

        [HttpGet("GetEnforceMaxBotflowVersioning")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status500InternalServerError)]
        public async Task<ActionResult<bool>> GetEnforceMaxBotflowVersioning()
        {
            try
            {
                var settings = await mireNixContext.Settings.FindAsync(1);


                if (settings == null)
                {
                    return NotFound("Settings record not found.");
                }

                return Ok(settings.EnforceMaxBotflowVersions);

            }
            catch (Exception e)
            {
                logger.LogError($"The following error occurred while retrieving the settings. : {e}");
                return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving the settings value.");
            }
        }

        [HttpPut("SetEnforceMaxBotflowVersioning")]
        [ProducesResponseType(StatusCodes.Status204NoContent)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status500InternalServerError)]
        public async Task<IActionResult> SetEnforceMaxBotflowVersioning([FromBody] bool enforceMaxBotflowVersions)
        {
            try
            {
                var settings = await mireNixContext.Settings.FindAsync(1);

                if (settings == null)
                {
                    return NotFound("Settings record not found.");
                }

                // Same pattern as the other setters: assign on the tracked row, then save.
                settings.EnforceMaxBotflowVersions = enforceMaxBotflowVersions;
                await mireNixContext.SaveChangesAsync();

                return Ok(new { message = "Enforce Maximum Botflow Versions updated successfully." });
            }
            catch (Exception e)
            {
                logger.LogError($"The following error occurred while updating enforceMaxBotflowVersions: {e}");
                return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while updating the settings.");
            }
        }

        [HttpPut("UpdateAllowConcurrentInstances")]
        [ProducesResponseType(StatusCodes.Status204NoContent)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        [ProducesResponseType(StatusCodes.Status500InternalServerError)]
        public async Task<IActionResult> UpdateAllowConcurrentInstances([FromBody] bool allowConcurrentInstances)
        {
            try
            {
                var settings = await mireNixContext.Settings.FindAsync(1);

                if (settings == null)
                {
                    return NotFound("Settings record not found.");
                }

                // Only the flag on the settings row changes here; the project rows are handled
                // after the reload below.
                settings.ShowRunMultipleBotflowInstancesCheckbox = allowConcurrentInstances;

                // Logs the requested value before anything is saved.
                logger.LogInformation($"Settings ShowRunMultipleBotflowInstancesCheckbox to -> {allowConcurrentInstances}");

                // Ensure the property is explicitly marked for update
                mireNixContext.Entry(settings)
                                 .Property(s => s.ShowRunMultipleBotflowInstancesCheckbox)
                                 .IsModified = true;

                // SaveChangesAsync returns the number of rows written; zero is only logged, and
                // the request still continues toward a 200 answer.
                int affected = await mireNixContext.SaveChangesAsync();
                if (affected < 1)
                {
                    logger.LogError("SaveChanges affected 0 rows. Update did not persist.");
                }

                // FindAsync returns the instance already tracked by this context without querying,
                // so this logs the in-memory value, not a fresh read.
                var updatedSettings = await mireNixContext.Settings.FindAsync(1);
                logger.LogInformation($"The ShowRunMultipleBotflowInstancesCheckbox was changed to -> {updatedSettings.ShowRunMultipleBotflowInstancesCheckbox}");

                // ReloadAsync overwrites the tracked entity with the values now in the database.
                await mireNixContext.Entry(settings).ReloadAsync();

                // Turning the setting off forces every project off as well; turning it on leaves
                // projects untouched. ExecuteSqlInterpolatedAsync sends {false} as a parameter,
                // not as literal text.
                if (!allowConcurrentInstances && mireNixContext.Database.IsNpgsql())
                {
                    // PostgreSQL's form: its names keep their case only when quoted.
                    await mireNixContext.Database.ExecuteSqlInterpolatedAsync(
                        $"UPDATE \"Projects\" SET \"AllowMultipleBotflowInstances\" = {false}");
                }
                else if (!allowConcurrentInstances)
                {
                    // Other providers take the table and column names unquoted.
                    await mireNixContext.Database.ExecuteSqlInterpolatedAsync(
                        $"UPDATE Projects SET AllowMultipleBotflowInstances = {false}");
                }

                // Reached whether or not the project rows were updated.
                return Ok(new { message = "AllowConcurrentInstances updated successfully." });
            }
            catch (Exception e)
            {
                logger.LogError($"The following error occurred while updating settings.AllowConcurrentInstances: {e}");
                return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while updating the settings.");
            }
        }
    }
}
