/*
 * Decides from the request path whether middleware checks apply. Only paths starting with "/api"
 * are checked, and domain checking also exempts exactly "/api/ping" and "/api/applicationinfo".
 */
using System;
using Microsoft.AspNetCore.Http;

namespace FoxCentral.Web.Extensions
{
    public static class HttpContextExtentions
    {
        /// <summary>
        /// Determines whether to completely skips domain checking or not
        /// </summary>
        /// <param name="context"></param>
        /// <returns></returns>
        public static bool ShouldSkipDomainChecking(this HttpContext context)
        {
            // The exemptions are exact matches, so "/api/ping/" with a trailing slash fails Equals
            // and is still domain-checked.
            if (!context.Request.Path.HasValue || !context.Request.Path.Value.StartsWith("/api") ||
                (context.Request.Path.HasValue && context.Request.Path.Value.Equals("/api/ping")) || 
                (context.Request.Path.HasValue && context.Request.Path.Value.Equals("/api/applicationinfo")))
            {
                return true;
            }
                return false;
        }

        public static bool ShouldSkipRpaApiConnectionChecking(this HttpContext context)
        {
            if (!context.Request.Path.HasValue || !context.Request.Path.Value.StartsWith("/api"))
            {
                return true;
            }
            return false;
        }
    }
}
