/*
 * Gatekeeps requests on the licensing connection. Once both the product key and the license API
 * key are set, a request may pass only if product key information can be obtained, with a single
 * refresh when the cached information is missing or invalid. Otherwise the pipeline stops with
 * status 527 and a JSON body naming the licensing API base address.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Extensions;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using Microsoft.AspNetCore.Http;
using Newtonsoft.Json;
using System;
using System.Threading.Tasks;

namespace FoxCentral.Web.Middleware
{
    public class RpaApiConnectionMiddleware
    {
        private readonly IProductKeyMetadataAccessor productKeyInfoService;
        private readonly ILicenseAPIKeyProvider licenseApiKeyProvider;
        private readonly IProductKeyProvider productKeyProvider;
        private readonly LicensingApiSettings rpaApiSettings;
        private readonly RequestDelegate next;

        public RpaApiConnectionMiddleware(
            IProductKeyMetadataAccessor productKeyInfoService,
            ILicenseAPIKeyProvider licenseApiKeyProvider,
            IProductKeyProvider productKeyProvider,
            LicensingApiSettings rpaApiSettings,
            RequestDelegate next)
        {
            this.productKeyInfoService = productKeyInfoService ?? throw new ArgumentNullException(nameof(productKeyInfoService));
            this.licenseApiKeyProvider = licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
            this.productKeyProvider = productKeyProvider ?? throw new ArgumentNullException(nameof(productKeyProvider));
            this.rpaApiSettings = rpaApiSettings ?? throw new ArgumentNullException(nameof(rpaApiSettings));
            this.next = next ?? throw new ArgumentNullException(nameof(next));
        }

        public async Task Invoke(HttpContext context)
        {
            context = context ?? throw new ArgumentNullException(nameof(context));

            // Before both keys are configured there is nothing to check against, so every request
            // passes. Requests that the context extension marks as exempt also pass.
            var isConfigured = this.productKeyProvider.IsSet() && this.licenseApiKeyProvider.IsSet();
            if (!isConfigured || context.ShouldSkipRpaApiConnectionChecking())
            {
                await next.Invoke(context);
                return;
            }

            // Cached information is refreshed only when it is missing or invalid, and then read
            // again.
            var connectionInfo = this.productKeyInfoService.GetProductKeyInformation();
            if (connectionInfo == null || !connectionInfo.IsValid)
            {
                await this.productKeyInfoService.UpdateProductKeyInformation();
                connectionInfo = this.productKeyInfoService.GetProductKeyInformation();
            }

            // Only a null result fails the request. Information that is still marked invalid after
            // the refresh lets the request continue.
            if (connectionInfo == null)
            {
                await FailRequestAndReturnErrorCode(context);
                return;
            }

            await next.Invoke(context);
        }

        /// <summary>
        /// Ends the request here without calling the next middleware.
        /// </summary>
        private async Task FailRequestAndReturnErrorCode(HttpContext context)
        {
            // Status and content type are set before the body is written, because response headers
            // go out with the first body write.
            context.Response.StatusCode = 527;
            var response = new RpaApiConnectionErrorDto
            {
                RpaApiUrl = rpaApiSettings.BaseAddress
            };
            context.Response.ContentType = "application/json";
            // Serialized with Json.NET default settings and written as UTF-8 bytes.
            var messageBytes = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(response));
            await context.Response.Body.WriteAsync(messageBytes);
        }
    }
}
