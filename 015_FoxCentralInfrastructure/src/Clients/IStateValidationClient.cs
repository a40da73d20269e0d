/*
 * Contract for posting a FoxCentralState snapshot authenticated by an API key.
 */
using FoxCentral.Domain;

namespace FoxCentral.Infrastructure.Clients;

public interface IStateValidationClient
{
    Task SendStateUpdate(string apiKey, FoxCentralState state);
}
