/*
 * Creates a UserEventData over the given HttpContext and elapsed time, so that callers depend only
 * on the IUserEventDataFactory interface.
 */
using FoxCentral.Infrastructure.Services.UserEvents;
using Microsoft.AspNetCore.Http;

namespace FoxCentral.Infrastructure.Factories
{

    public class UserEventDataFactory : IUserEventDataFactory
    {
        public IUserEventData BuildUserEventData(HttpContext context, long elapsedMilliseconds)
        {
            return new UserEventData(context, elapsedMilliseconds);
        }
    }
}
