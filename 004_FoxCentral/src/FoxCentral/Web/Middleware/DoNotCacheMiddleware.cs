/*
 * Middleware that calls SetNoCacheHeaders on the response of each request it sees, then passes the
 * request on to the next component.
 */
using System.Threading.Tasks;
using Microsoft.AspNetCore.Http;
using FoxCentral.Web.Extensions;

namespace FoxCentral.Web.Middleware
{
    public class DoNotCacheMiddleware
    {
        private RequestDelegate next;

        public DoNotCacheMiddleware(RequestDelegate next)
        {
            this.next = next;
        }

        public async Task Invoke(HttpContext context)
        {
            var response = context.Response;
            // This runs before next so the headers are set before the response starts; once
            // downstream code begins writing, headers can no longer change.
            response.SetNoCacheHeaders();
            await this.next.Invoke(context);
        }
    }
}
