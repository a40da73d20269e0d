/*
 * Read-only view of one user request: user, path, method, client address and machine, and elapsed
 * milliseconds.
 */
namespace FoxCentral.Infrastructure.Services.UserEvents;

public interface IUserEventData
{
    string UserName { get; }
    string RequestPath { get; }
    string RequestMethod { get; }
    string ConnectionIpAddress { get; }
    string ConnectionMachineName { get; }
    long ElapsedMilliseconds { get; }
}
