/*
 * Contract to log one user event asynchronously from its request data.
 */
using System.Threading.Tasks;
namespace FoxCentral.Infrastructure.Services.UserEvents;

public interface IUserEventService
{
    Task LogUserEvent(IUserEventData userEventData);
}
