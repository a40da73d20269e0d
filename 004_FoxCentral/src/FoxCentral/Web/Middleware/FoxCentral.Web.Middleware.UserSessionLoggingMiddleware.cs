/*
 * Times each request from before the rest of the pipeline runs until it returns, then logs a user
 * event built from the context and the elapsed milliseconds, unless the context has been disposed
 * by then.
 */
using FoxCentral.Infrastructure.Factories;
using FoxCentral.Infrastructure.Services.UserEvents;
using Microsoft.AspNetCore.Http;
using System.Diagnostics;
using System.Threading.Tasks;

namespace FoxCentral.Web.Middleware
{
    public class UserSessionLoggingMiddleware
    {
        private readonly RequestDelegate next;
        private readonly IUserEventDataFactory userEventDataFactory;

        public UserSessionLoggingMiddleware(RequestDelegate next, IUserEventDataFactory userEventDataFactory)
        {
            this.next = next;
            this.userEventDataFactory = userEventDataFactory;
        }

        /// <summary>
        /// ASP.NET Core resolves extra Invoke parameters from the request's services on each call,
        /// so the event service can be request-scoped while the factory comes from the constructor.
        /// </summary>
        public async Task Invoke(
            HttpContext context,
            IUserEventService eventService
        )
        {
            // The elapsed time covers all downstream middleware and the endpoint.
            var timer = new Stopwatch();
            timer.Start();

            // If a later component throws, the exception propagates and no event is logged.
            await next.Invoke(context);

            var isContextDisposed = false;
            try
            {
                // Reading the user name works as a probe: a disposed context throws
                // ObjectDisposedException, and the value itself is discarded.
                var blank = context?.User.Identity.Name;
            }
            catch (System.ObjectDisposedException)
            {
                isContextDisposed = true;
            }
            
            if (!isContextDisposed)
            {
                var eventData = this.userEventDataFactory.BuildUserEventData(context, timer.ElapsedMilliseconds);
                await eventService.LogUserEvent(eventData);
            }
        }
    }
}
