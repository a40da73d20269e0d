/*
 * Declares a fluent builder in which each Add method returns the interface so calls can chain.
 * UpdateStateAsync is the only async member and the only one that does not return the interface,
 * so it ends a chain. The bot adds take a Bot and the rest take nothing.
 */
using FoxCentral.Domain;

namespace FoxCentral.Web.StateManagement
{
    public interface IStateManagerClient
    {
        // Domain Adds
        IStateManagerClient AddBot(Bot bot);

        IStateManagerClient AddEnabledBot(Bot bot);

        IStateManagerClient AddConnectedBot(Bot bot);

        IStateManagerClient AddConnectedEnabledBot(Bot bot);

        IStateManagerClient AddRunningBot(Bot bot);

        IStateManagerClient AddUser();

        IStateManagerClient AddAdminUser();

        IStateManagerClient AddJob();

        IStateManagerClient AddActiveJobInstance();

        IStateManagerClient AddSchedule();

        IStateManagerClient AddData();

        IStateManagerClient AddProject();

        Task UpdateStateAsync();
    }
}
