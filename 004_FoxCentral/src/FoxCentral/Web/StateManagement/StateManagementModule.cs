/*
 * Registers the state-management types with Autofac. It loads the client module first, then maps
 * StateManagerService and StateManagerClient to their interfaces.
 */
using Autofac;
using FoxCentral.Infrastructure.Clients;

namespace FoxCentral.Web.StateManagement;

public class StateManagementModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterModule<ClientModule>();

        builder.RegisterType<StateManagerService>().As<IStateManagerService>();
        builder.RegisterType<StateManagerClient>().As<IStateManagerClient>();
    }
}
