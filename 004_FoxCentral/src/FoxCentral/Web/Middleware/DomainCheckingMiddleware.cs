/*
 * Request gate that lets a request go down the pipeline only if the context says to skip domain
 * checking, or if the domain helper reports that the machine is on a domain. Otherwise it
 * short-circuits with a custom status code and never calls next, so no later middleware runs for
 * that request.
 */
using FoxCentral.Web.Constants;
using FoxCentral.Web.Helpers;
using Microsoft.AspNetCore.Http;
using System;
using System.Threading.Tasks;
using FoxCentral.Web.Extensions;

namespace FoxCentral.Web.Middleware
{
    public class DomainCheckingMiddleware
    {
        private readonly RequestDelegate next;
        private readonly IDomainHelper domainHelper;

        public DomainCheckingMiddleware(RequestDelegate next, IDomainHelper domainHelper)
        {
            this.next = next ?? throw new ArgumentNullException(nameof(next));
            this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
        }

        public async Task Invoke(HttpContext context)
        {
            context = context ?? throw new ArgumentNullException(nameof(context));
            if (context.ShouldSkipDomainChecking())
            {
                await this.next(context);
                return;
            }

            if (this.domainHelper.IsMachineOnDomain())
            {
                await this.next(context);
                return;
            }
            // Only the status code is set here, and next is not called, so the pipeline ends at
            // this point and nothing is written to the body.
            context.Response.StatusCode = CustomStatusCodes.MachineNotOnDomainError;
            return;
        }
    }
}
