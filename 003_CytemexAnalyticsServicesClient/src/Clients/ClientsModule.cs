/*
 * Registers the client implementations with Ninject so that each contract interface resolves to
 * its concrete client, and lets TcpClient be resolved as itself.
 */
using System.Net.Sockets;
using Cytemex.Analytics.Services.Common.Contracts;
using Ninject.Modules;

namespace Cytemex.Analytics.Services.Client.Clients
{
    public class ClientsModule : NinjectModule
    {
        public override void Load()
        {
            // With Ninject's default transient scope, each resolution creates a new TcpClient.
            Bind<TcpClient>().ToSelf();
            Bind<IBlobStorageHttpClient>().To<BlobStorageHttpClient>();
            Bind<IEventHubHttpClient>().To<EventHubHttpClient>();
            Bind<IEventHubClient>().To<EventHubClient>();
            Bind<INasSdkHttpClient>().To<NasSdkHttpClient>();
            Bind<IWelbeVoServicesClient>().To<WelbeVoServicesClient>();
        }
    }
}
