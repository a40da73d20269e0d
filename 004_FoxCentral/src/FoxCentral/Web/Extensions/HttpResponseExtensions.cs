using Microsoft.AspNetCore.Http;

using System.Net;

namespace FoxCentral.Web.Extensions
{
    public static class HttpResponseExtensions
    {
        /// <summary>
        /// Sets no cache headers with many potential overrides.
        /// </summary>
        /// <param name="response">HTTP response to set</param>
        public static void SetNoCacheHeaders(this HttpResponse response)
        {
            // Headers that are already set are left alone, so a caller can override any of these
            // values.
            if (!response.Headers.ContainsKey("Cache-Control"))
            {
                // The header name is written out, as ToString() on the enum gives "CacheControl"
                // with no hyphen.
                response.Headers.Append("Cache-Control",
                    "no-store, no-cache, must-revalidate, proxy-revalidate");
            }

            if (!response.Headers.ContainsKey(HttpRequestHeader.Pragma.ToString()))
            {
                response.Headers.Append(HttpRequestHeader.Pragma.ToString(), "no-cache");
            }

            if (!response.Headers.ContainsKey(HttpRequestHeader.Expires.ToString()))
            {
                response.Headers.Append(HttpRequestHeader.Expires.ToString(), "0");
            }

            // Surrogate-Control is aimed at CDN and surrogate caches, which Cache-Control may not
            // cover.
            if (!response.Headers.ContainsKey("Surrogate-Control"))
            {
                response.Headers.Append("Surrogate-Control", "no-store");
            }
        }
    }
}
