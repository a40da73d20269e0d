/*
 * Builds user event data from an HTTP request's context and an elapsed time in milliseconds.
 */
using FoxCentral.Infrastructure.Services.UserEvents;
using Microsoft.AspNetCore.Http;

namespace FoxCentral.Infrastructure.Factories;

public interface IUserEventDataFactory
{
    public IUserEventData BuildUserEventData(HttpContext context, long elapsedMilliseconds);
}
