/*
 * Declares one async method that applies a state delta.
 */
using FoxCentral.Web.Models;

namespace FoxCentral.Web.StateManagement
{
    public interface IStateManagerService
    {
        Task UpdateState(FoxCentralStateDelta delta);
    }
}
