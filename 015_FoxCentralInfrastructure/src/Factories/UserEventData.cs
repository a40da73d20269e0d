/*
 * Reports request details for a user event by reading the stored HttpContext each time a property
 * is accessed, plus an elapsed time fixed at construction. The values therefore reflect the state
 * of the context when they are read, not when the object was built.
 */
using FoxCentral.Infrastructure.Services.UserEvents;
using Microsoft.AspNetCore.Http;
using Newtonsoft.Json;
using System.Net;

namespace FoxCentral.Infrastructure.Factories
{
    public class UserEventData : IUserEventData
    {
        private readonly HttpContext context;

        public UserEventData(HttpContext context, long elapsedMilliseconds)
        {
            this.context = context;
            ElapsedMilliseconds = elapsedMilliseconds;
        }

        public string UserName => context.User.Identity.Name;

        public string RequestPath => context.Request.Path;

        public string RequestMethod => context.Request.Method;

        public string ConnectionIpAddress => context.Connection.RemoteIpAddress.ToString();

        public string ConnectionMachineName
        {
            get
            {
                try
                {
                    // Performs a reverse DNS lookup on every read; any failure, such as an address
                    // with no resolvable name, falls back to the IP address string.
                    return Dns.GetHostEntry(context.Connection.RemoteIpAddress.ToString()).HostName;
                }
                catch
                {
                    return context.Connection.RemoteIpAddress.ToString();
                }
            }
        }

        public long ElapsedMilliseconds { get; }
    }
}
