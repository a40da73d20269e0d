/*
 * Exposes the license endpoints under api/license. The GET returns product-key metadata, while
 * activate, deactivate, edit and activate-with-sql require the Administrator policy. Each write
 * endpoint goes through the private ActivateLicense and DeactivateLicense helpers. These call the
 * license service client, store or clear the product key and API key through their providers, and
 * write an audit event. A successful change ends with RestartServer. The edit flow deactivates the
 * old key before activating the new one and tries to reactivate the old key if the new one fails,
 * while the SQL flow validates both database connections before activating and saving the
 * settings.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Domain.Specifications.AuditLogEvents;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Repositories;
using FoxCentral.Infrastructure.Services.ProtectionCertificates;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Threading.Tasks;

namespace FoxCentral.Web.Api
{
    [Route("api/license")]
    [ApiController]
    [Produces("application/json")]
    [ExcludeFromCodeCoverage]
    public class LicenseController : ControllerBase
    {
        /// <summary>
        /// Read only by GetLicenseMetadata; the edit flow refreshes metadata through
        /// productKeyMetadataAccessor below, which is injected with the same interface type.
        /// </summary>
        private readonly IProductKeyMetadataAccessor licenseMetadataProvider;
        private readonly ILicenseServiceClient licenseServiceClient;
        private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
        private readonly IProductKeyProvider productKeyProvider;
        /// <summary>
        /// Handed to AddRestartServiceStep each time RestartServer builds a service manager
        /// configuration.
        /// </summary>
        private readonly RpaStartupConfiguration startupConfiguration;
        /// <summary>
        /// Used only to raise the restart flag just before a restart is requested.
        /// </summary>
        private readonly IProductKeyMetadataManagerService licenseManagerService;
        private readonly IRestartService restartService;
        /// <summary>
        /// Used only on the failure path of deactivation, to store and reconcile decryption
        /// certificates.
        /// </summary>
        private readonly IProtectionCertificateManagementService certificateManagementService;
        /// <summary>
        /// Deactivation resets the completed opt-in flag here before it contacts the license
        /// service.
        /// </summary>
        private readonly IAnalyticsConfigurationRepository analyticsConfigurationRepository;
        private readonly IApplicationInfoService applicationInfoService;
        private readonly ISqlConfigurationProvider sqlConfigurationProvider;
        /// <summary>
        /// Records which SQL configuration mode is saved: ActivateLicense writes LocalDB when none
        /// is set, and StoreSqlConfig writes BuiltIn.
        /// </summary>
        private readonly IRegistryHelper registryHelper;
        private readonly ILogger<LicenseController> logger;
        private readonly IAuditLogService auditLogService;
        private readonly IProductKeyMetadataAccessor productKeyMetadataAccessor;

        /// <summary>
        /// Every dependency is required; any null argument throws ArgumentNullException, so a
        /// missing registration fails when the controller is created rather than partway through a
        /// request.
        /// </summary>
        public LicenseController(
            IProductKeyMetadataAccessor licenseMetadataProvider,
            ILicenseServiceClient licenseServiceClient,
            ILicenseAPIKeyProvider licenseApiKeyProvider,
            IProductKeyProvider productKeyProvider,
            RpaStartupConfiguration startupConfiguration,
            IProductKeyMetadataManagerService licenseManagerService,
            IRestartService restartService,
            IProtectionCertificateManagementService certificateManagementService,
            IAnalyticsConfigurationRepository analyticsConfigurationRepository,
            IApplicationInfoService applicationInfoService,
            ISqlConfigurationProvider sqlConfigurationProvider,
            IRegistryHelper registryHelper,
            ILoggerFactory loggerFactory,
            IAuditLogService auditLogService,
            IProductKeyMetadataAccessor productKeyMetadataAccessor)
        {
            this.licenseMetadataProvider = licenseMetadataProvider ?? throw new ArgumentNullException(nameof(licenseMetadataProvider));
            this.licenseServiceClient = licenseServiceClient ?? throw new ArgumentNullException(nameof(licenseServiceClient));
            this.licenseApiKeyProvider = licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
            this.productKeyProvider = productKeyProvider ?? throw new ArgumentNullException(nameof(productKeyProvider));
            this.startupConfiguration = startupConfiguration ?? throw new ArgumentNullException(nameof(startupConfiguration));
            this.licenseManagerService = licenseManagerService ?? throw new ArgumentNullException(nameof(licenseManagerService));
            this.restartService = restartService ?? throw new ArgumentNullException(nameof(restartService));
            this.certificateManagementService = certificateManagementService ?? throw new ArgumentNullException(nameof(certificateManagementService));
            this.analyticsConfigurationRepository = analyticsConfigurationRepository ?? throw new ArgumentNullException(nameof(analyticsConfigurationRepository));
            this.applicationInfoService = applicationInfoService ?? throw new ArgumentNullException(nameof(applicationInfoService));
            this.sqlConfigurationProvider = sqlConfigurationProvider ?? throw new ArgumentNullException(nameof(sqlConfigurationProvider));
            this.registryHelper = registryHelper ?? throw new ArgumentNullException(nameof(registryHelper));
            this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
            this.productKeyMetadataAccessor = productKeyMetadataAccessor ?? throw new ArgumentNullException(nameof(productKeyMetadataAccessor));

            // The logger is created from the factory rather than injected as a typed logger; a
            // null factory throws like every other dependency.
            ILoggerFactory loggerFactory1 = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            logger = loggerFactory1.CreateLogger<LicenseController>();
        }

        [HttpGet]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status404NotFound)]
        public ActionResult<ProductKeyMetadata> GetLicenseMetadata()
        {
            // A null result from the accessor becomes 404; otherwise the metadata is returned as
            // the JSON body with 200.
            ProductKeyMetadata licenseMetadata = licenseMetadataProvider.GetProductKeyInformation();

            if (licenseMetadata == null)
            {
                return NotFound();
            }

            return Ok(licenseMetadata);
        }

        [HttpPost("activate")]
        [Authorize(Policy = "Administrator")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        public async Task<IActionResult> ActivateLicense([FromBody] LicenseDto activateLicenseDto)
        {
            // The null-forgiving operator assumes the body carries a key; the helper reports
            // rejected or failing keys through the result instead of throwing, except for
            // exceptions that GetApiKey does not catch.
            ActivateDeactivateLicenseResult result = await ActivateLicense(activateLicenseDto.LicenseKey!);

            if (result.Succeeded)
            {
                // The SQL mode is written only when none has been saved yet, so an earlier BuiltIn
                // setting from activate-with-sql is kept.
                if (!registryHelper.IsSqlConfigSet())
                {
                    // LocalDB setting for activating new rpacentral instance with no sql config
                    registryHelper.SaveSqlConfig(SqlConfiguration.LocalDB);
                }
                // The restart is requested only after the key is stored and the SQL mode is
                // settled.
                await RestartServer();
                return Ok();
            }

            // ErrorMessage is empty for domain-resolution and unexpected failures, so the 400 body
            // can carry no text.
            logger.LogError(result.ErrorMessage);
            return BadRequest(result.ErrorMessage);
        }

        [HttpPost("deactivate")]
        [Authorize(Policy = "Administrator")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        public async Task<IActionResult> DeactivateLicense()
        {
            // A blank stored API key is treated as no license, and the 400 is returned before any
            // remote call or state change.
            string apiKey = licenseApiKeyProvider.GetAPIKey();

            if (string.IsNullOrWhiteSpace(apiKey))
            {
                return BadRequest("No license found.");
            }

            ActivateDeactivateLicenseResult activateNewLicenseResult = await DeactivateLicense(apiKey);
            if (activateNewLicenseResult.Succeeded)
            {
                await RestartServer();
                return Ok();
            }

            // The message comes from whichever step of DeactivateLicense failed. No restart is
            // requested on this path.
            return BadRequest(activateNewLicenseResult.ErrorMessage);
        }

        [HttpPost("edit")]
        [Authorize(Policy = "Administrator")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        public async Task<ActionResult<UpdateLicenseErrorDto>> EditLicense([FromBody] LicenseDto licenseDto)
        {
            logger.LogInformation("Validating the new license key when updating license key.");
            // The new key is checked before anything is deactivated, so an invalid key leaves the
            // current license untouched; ActivateLicense later asks the license service for this
            // API key a second time.
            string? newApiKey = await GetApiKey(licenseDto.LicenseKey!);

            if (string.IsNullOrEmpty(newApiKey))
            {
                string invalidLicenseMessage = "The license key is invalid.";

                logger.LogWarning(invalidLicenseMessage);
                return BadRequest(new UpdateLicenseErrorDto
                {
                    ErrorType = UpdateLicenseErrorType.InvalidLicense,
                    ErrorMessage = invalidLicenseMessage
                });
            }

            logger.LogInformation("Retrieving the old license and api keys when updating license key.");
            // Get the old key to be able to deactivate it
            string? oldApiKey = licenseApiKeyProvider.GetAPIKey();
            // The old product key is kept in memory so the rollback below can reactivate it after
            // the old license has been deactivated and cleared.
            string oldLicenseKey = productKeyProvider.GetProductKey();
            // Only the old API key is checked; the old product key matters only if the rollback
            // path runs.
            if (string.IsNullOrWhiteSpace(oldApiKey))
            {
                string noLicenseFoundMassage = "No license found.";

                logger.LogWarning(noLicenseFoundMassage);
                return BadRequest(new UpdateLicenseErrorDto
                {
                    ErrorType = UpdateLicenseErrorType.OldLicenseNotFound,
                    ErrorMessage = noLicenseFoundMassage
                });
            }

            logger.LogInformation("Deactivating the old license key when updating license key.");
            // Deactivate the old key
            ActivateDeactivateLicenseResult deactivateOldLicenseResult = await DeactivateLicense(oldApiKey);
            // When deactivation fails, the old license is left as it was and no restart is
            // requested.
            if (!deactivateOldLicenseResult.Succeeded)
            {
                return BadRequest(new UpdateLicenseErrorDto
                {
                    ErrorType = UpdateLicenseErrorType.DeactivateOldLicenseFailed,
                    ErrorMessage = "A connection error occured when updating your license key. Please try again. If this issue persists, contact Fabrikam support."
                });
            }

            logger.LogInformation("Activating the new license key when updating license key.");
            // Activate the new key
            ActivateDeactivateLicenseResult activateNewLicenseResult = await ActivateLicense(licenseDto.LicenseKey!);

            // At this point the old key is already deactivated and cleared from the credential
            // store, so the success path and the failure path below both restart the server.
            if (activateNewLicenseResult.Succeeded)
            {
                // New license key succeeded, restart RPAC
                logger.LogInformation("Activating the new license key succeeded when updating license key.");
                // The restart is requested first, and the metadata refresh is awaited before the
                // 200 is returned.
                await RestartServer();
                // Need to update the license metadata to update information like expiration date
                await productKeyMetadataAccessor.UpdateProductKeyInformation();
                return Ok();
            }
            else
            {
                logger.LogError("Failed to activate the new license key when updating license key.");
            }

            // New license key failed, re-activate the old key
            logger.LogInformation("Activating the old license key when updating license key.");
            // Rollback reuses the saved old product key; ActivateLicense fetches a fresh API key
            // for it and stores both keys again on success.
            ActivateDeactivateLicenseResult activateOldLicenseResult = await ActivateLicense(oldLicenseKey);

            string errorMessage;
            UpdateLicenseErrorType errorType;

            if (activateOldLicenseResult.Succeeded)
            {
                // New license failed but restoring the old license succeeded
                logger.LogError("Failed to activate the new license but reverting back to old license succeeded.");
                // This is an exact string match against the text ActivateLicense returns for
                // LicenseActivationException. Changing either text sends this case to
                // ActivateNewLicenseFailed, which every other failure already gets.
                if (activateNewLicenseResult.ErrorMessage == "This license key is already in use or has expired.")
                {
                    errorMessage = "This license key is already in use or has expired.";
                    errorType = UpdateLicenseErrorType.NewLicenseExpiredOrHasBeenUsed;
                }
                else
                {
                    errorMessage = "A connection error occured when updating your license key. Please try again. If this issue persists, contact Fabrikam support.";
                    errorType = UpdateLicenseErrorType.ActivateNewLicenseFailed;
                }
            }
            else
            {
                // Both the new and the old key failed to activate, so no key is stored any more
                // and the client is asked to enter one again.
                logger.LogCritical("Failed to activate the new license and failed to revert back to old license. RPAC now has no license.");
                errorMessage = "Your previous license was deactivated and a connection error occured when updating your key. Please enter it again. If this issue persists, contact Fabrikam support.";
                errorType = UpdateLicenseErrorType.RpacHasNoLicense;
            }

            // The server is restarted even on failure because the stored keys changed during this
            // request.
            await RestartServer();
            return BadRequest(new UpdateLicenseErrorDto
            {
                ErrorType = errorType,
                ErrorMessage = errorMessage
            });
        }

        [HttpPost("activate-with-sql")]
        [Authorize(Policy = "Administrator")]
        [ProducesResponseType(StatusCodes.Status200OK)]
        [ProducesResponseType(StatusCodes.Status400BadRequest)]
        public async Task<IActionResult> ActivateLicenseAndStoreSqlConfig([FromBody] LicenseWithSqlConfigDto licenseWithSqlConfigDto)
        {
            // Both branches validate this copy of the connection fields, while StoreSqlConfig
            // later reads the original DTO.
            SqlConnectionDto connectionDto = new()
            {
                UseConnectionString = licenseWithSqlConfigDto.UseConnectionString,
                Username = licenseWithSqlConfigDto.Username,
                Password = licenseWithSqlConfigDto.Password,
                ServerName = licenseWithSqlConfigDto.ServerName,
                RpacWebConnectionString = licenseWithSqlConfigDto.RpacWebConnectionString,
                RpacKeysConnectionString = licenseWithSqlConfigDto.RpacKeysConnectionString,
            };
            // With SkipLicenseActivation set, the license service is not contacted at all; only
            // the SQL connection is validated and stored before the restart.
            if (licenseWithSqlConfigDto.SkipLicenseActivation)
            {
                // Assume a valid license key has been provided. If they use an invalid key, the license check service will error and resolve the issue before any actual RPAC feature is used
                // This prevents the unnecessary process of having to re-enter the credentials to bypass a license error
                var validateTaskSuccess = await this.ValidateSqlConnection(connectionDto);
                if (!validateTaskSuccess)
                {
                    const string sqlValidateFailMessage = "Failed to validate connection to RPACentral databases.";
                    logger.LogError(sqlValidateFailMessage);
                    return BadRequest(sqlValidateFailMessage);
                }
                // The settings are persisted only after both databases were reached.
                StoreSqlConfig(licenseWithSqlConfigDto);
                await RestartServer();
                return Ok();
            }

            ActivateDeactivateLicenseResult activateNewLicenseResult;
            // SQL is validated before activation, so an unreachable database returns 400 without
            // the license being activated.
            var sqlValidateTaskSuccess = await this.ValidateSqlConnection(connectionDto);
            if (!sqlValidateTaskSuccess)
            {
                const string sqlValidateFailMessage = "Failed to validate connection to RPACentral databases.";
                logger.LogError(sqlValidateFailMessage);
                return BadRequest(sqlValidateFailMessage);
            }
            activateNewLicenseResult = await ActivateLicense(licenseWithSqlConfigDto.LicenseKey!);
            if (activateNewLicenseResult.Succeeded)
            {
                // The SQL settings are saved only after activation succeeds, so a failed
                // activation leaves the stored SQL settings unchanged.
                StoreSqlConfig(licenseWithSqlConfigDto);
                await RestartServer();
                return Ok();
            }

            logger.LogError(activateNewLicenseResult.ErrorMessage);
            return BadRequest(activateNewLicenseResult.ErrorMessage);
        }

        /// <summary>
        /// The restart flag is set before the restart service is called. The log line is written
        /// only after that call returns.
        /// </summary>
        private async Task RestartServer()
        {
            licenseManagerService.SetRestartFlag(true);
            ServiceManagerConfigurationBuilder serviceManagerConfigurationBuilder = new ServiceManagerConfigurationBuilder()
                .AddRestartServiceStep(startupConfiguration);
            await restartService.RestartRpaCentral(serviceManagerConfigurationBuilder);
            logger.LogInformation("Initiated RPA Central restart through service manager. RPA Central will now shut down.");
        }

        private async Task<ActivateDeactivateLicenseResult> DeactivateLicense(string apiKey)
        {
            // Succeeded starts false. The inner catches set ErrorMessage and rethrow, so the outer
            // catch does the logging and certificate reconciliation in one place.
            ActivateDeactivateLicenseResult result = new ActivateDeactivateLicenseResult();
            try
            {
                // Opt-in is reset before any remote call, so it stays reset even when deactivation
                // then fails.
                analyticsConfigurationRepository.SetHasCompletedOptIn(false);
                try
                {
                    // Local keys are cleared only after the license service accepts the
                    // deactivation, so a remote failure leaves both keys stored.
                    await this.licenseServiceClient.DeactivateLicense(apiKey);
                    this.logger.LogDebug("Api key deactivated");
                }
                catch (Exception exception)
                {
                    this.logger.LogWarning("Failed to deactivate the license on RPA API: " + exception.Message + " " + exception.StackTrace);
                    result.ErrorMessage = "A connection error occur and your license was not deactivated. Please try again. If this issue persists, contact Fabrikam support.";
                    throw;
                }
                try
                {
                    // The product key is cleared first; if clearing the API key throws, the
                    // product key is already gone while the API key remains.
                    this.productKeyProvider.Clear();
                    this.licenseApiKeyProvider.Clear();
                    this.logger.LogInformation("Product key and api key removed from credential store");
                }
                catch (Exception exception)
                {
                    this.logger.LogWarning("Failed to remove license key and api key from credential store: " + exception.Message + " " + exception.StackTrace);
                    result.ErrorMessage = "A connection error occur and your license was not deactivated. Please try again. If this issue persists, contact Fabrikam support.";
                    throw;
                }
                // The audit event records the caller's remote IP and identity name. An exception
                // here also reaches the outer catch and marks the result as failed.
                await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                {
                    AuditLogKind = AuditLogEventKind.LicenseDeactivated,
                    IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                    Username = User.Identity.Name,
                });

                result.Succeeded = true;
                result.ErrorMessage = string.Empty;
            }
            catch (Exception exception)
            {
                // Any failure triggers certificate reconciliation. Its own errors are logged and
                // swallowed so that the result is still returned.
                logger.LogWarning("Failed to deactivate api key: " + exception.Message + " " + exception.StackTrace);

                try
                {
                    await this.certificateManagementService.StoreAndReconcileDecryptionCertificates();
                    this.logger.LogInformation("Successfully reconciled certificates");
                }
                catch (Exception ex)
                {
                    this.logger.LogError("Failed to reconcile certificates: " + ex.Message);
                }

                result.Succeeded = false;
            }

            return result;
        }

        private async Task<ActivateDeactivateLicenseResult> ActivateLicense(string licenseKey)
        {
            // This call sits outside the try: LicensingApiException becomes null inside GetApiKey,
            // but any other exception propagates to the calling endpoint.
            string? apiKey = await GetApiKey(licenseKey);

            if (string.IsNullOrEmpty(apiKey))
            {
                const string invalidKeyMessage = "The license key is invalid.";
                logger.LogWarning(invalidKeyMessage);

                return new ActivateDeactivateLicenseResult
                {
                    Succeeded = false,
                    ErrorMessage = invalidKeyMessage
                };
            }

            try
            {
                // Keys are persisted only after the license service activates the API key, product
                // key first and API key second.
                await licenseServiceClient.ActivateLicense(apiKey);
                productKeyProvider.SetProductKey(licenseKey);
                licenseApiKeyProvider.SetAPIKey(apiKey);

                // The audit event carries the full license key in DetailOne, alongside the
                // caller's IP and name.
                await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                {
                    AuditLogKind = AuditLogEventKind.LicenseActivated,
                    DetailOne = "LicenseKey: " + licenseKey,
                    IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                    Username = User.Identity.Name,
                });

                return new ActivateDeactivateLicenseResult
                {
                    Succeeded = true,
                    ErrorMessage = string.Empty
                };
            }
            catch (ComputerDomainResolutionException)
            {
                // The guidance text is only logged; the caller receives an empty ErrorMessage.
                const string domainFailureMessage = "Unable to activate the license. "
                    + "Please check the server's network connectivity to your domain, and try again";
                logger.LogWarning(domainFailureMessage);

                return new ActivateDeactivateLicenseResult
                {
                    Succeeded = false,
                    ErrorMessage = string.Empty
                };
            }
            catch (LicenseActivationException)
            {
                // EditLicense compares against this exact text to report
                // NewLicenseExpiredOrHasBeenUsed.
                string licenseAlreadyInUse = "This license key is already in use or has expired.";
                logger.LogWarning(licenseAlreadyInUse);

                return new ActivateDeactivateLicenseResult
                {
                    Succeeded = false,
                    ErrorMessage = licenseAlreadyInUse
                };
            }
            catch (Exception exception)
            {
                // The exception message and stack trace go only to the log; the caller gets an
                // empty ErrorMessage.
                string licenseActivationFailed = "Failed to activate license due to unknown reason. Error: " + exception.Message + " " + exception.StackTrace;
                logger.LogWarning(licenseActivationFailed);

                return new ActivateDeactivateLicenseResult
                {
                    Succeeded = false,
                    ErrorMessage = string.Empty
                };
            }
        }

        /// <summary>
        /// A product key that the license service refuses (401/403) counts as an invalid key.
        /// </summary>
        private async Task<string?> GetApiKey(string licenseKey)
        {
            try
            {
                // Exception types other than LicensingApiException are not caught here and reach
                // the caller.
                return await licenseServiceClient.GetApiKey(licenseKey);
            }
            catch (LicensingApiException exception)
            {
                logger.LogWarning(exception.Message);
                return null;
            }
        }

        private async Task<bool> ValidateSqlConnection(SqlConnectionDto sqlConnectionDto)
        {
            try
            {
                SqlConnectionTestResultDto result = await this.applicationInfoService.ValidateSqlConnection(sqlConnectionDto);
                // Both databases must connect, so one success and one failure gives false. An
                // ArgumentException from the service also maps to false, and other exceptions
                // propagate.
                return result.RpacWebDBConnectionSuccess && result.RpacKeysDBConnectionSuccess;
            }
            catch (ArgumentException)
            {
                return false;
            }
        }

        private void StoreSqlConfig(LicenseWithSqlConfigDto licenseWithSqlConfigDto)
        {
            // UseConnectionString decides which set of fields is stored; the other set is ignored.
            if (licenseWithSqlConfigDto.UseConnectionString)
            {
                sqlConfigurationProvider.SetRpacConnectionStrings(
                    licenseWithSqlConfigDto.RpacWebConnectionString,
                    licenseWithSqlConfigDto.RpacKeysConnectionString);
            }
            else
            {
                sqlConfigurationProvider.SetRpacDbServerInfo(
                    licenseWithSqlConfigDto.ServerName,
                    licenseWithSqlConfigDto.Username,
                    licenseWithSqlConfigDto.Password);
            }
            // The mode is marked BuiltIn in both branches, replacing any LocalDB setting written
            // by a plain activation.
            registryHelper.SaveSqlConfig(SqlConfiguration.BuiltIn);
        }
    }
}
