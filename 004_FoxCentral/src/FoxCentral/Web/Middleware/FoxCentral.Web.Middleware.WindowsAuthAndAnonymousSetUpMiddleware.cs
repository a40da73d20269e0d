/*
 * Lets authenticated requests and paths beginning with "/Anonymous" continue through the pipeline.
 * Every other request receives a Windows authentication challenge and goes no further.
 */
using Microsoft.AspNetCore.Authentication;
using Microsoft.AspNetCore.Http;
using System;
using System.Threading.Tasks;

namespace FoxCentral.Web.Middleware
{
    public class WindowsAuthAndAnonymousSetUpMiddleware
    {
        private readonly RequestDelegate next;

        public WindowsAuthAndAnonymousSetUpMiddleware(RequestDelegate next)
        {
            this.next = next ?? throw new ArgumentNullException(nameof(next));
        }

        public async Task Invoke(HttpContext context)
        {
            context = context ?? throw new ArgumentNullException(nameof(context));

            // The prefix test is case-sensitive, so "/anonymous" does not match and gets
            // challenged.
            if (context.User.Identity.IsAuthenticated || context.Request.Path.ToString().StartsWith("/Anonymous"))
            {
                await next.Invoke(context);
                return;
            }

            // Triggers the Windows scheme's challenge response. Without a call to the next
            // middleware the request stops here.
            await context.ChallengeAsync("Windows");
        }
    }
}
