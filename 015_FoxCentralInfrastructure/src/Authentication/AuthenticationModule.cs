/*
 * Autofac module that wires up the authorization layer. It first pulls in the database, settings,
 * client and provider modules that supply the handlers' constructor dependencies, then registers
 * each requirement handler as an IAuthorizationHandler.
 */
using Autofac;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Settings;
using Microsoft.AspNetCore.Authorization;

namespace FoxCentral.Infrastructure.Authentication;

public class AuthenticationModule : Module
{
    
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterModule<DatabaseModule>();
        builder.RegisterModule<SettingsModule>();
        builder.RegisterModule<ClientModule>();
        builder.RegisterModule<ProvidersModule>();
        
        // All seven handlers share one service type, so resolving
        // IEnumerable<IAuthorizationHandler> yields every one of them, and each acts only on its
        // own requirement type.
        builder.RegisterType<IsAdminHandler>().As<IAuthorizationHandler>();
        builder.RegisterType<IsEnabledUserHandler>().As<IAuthorizationHandler>();
        builder.RegisterType<IsLicensedUserHandler>().As<IAuthorizationHandler>();
        builder.RegisterType<IsBotEditionHandler>().As<IAuthorizationHandler>();
        builder.RegisterType<IsStandardEditionHandler>().As<IAuthorizationHandler>();
        builder.RegisterType<IsParticipantOrAdminHandler>().As<IAuthorizationHandler>();
        builder.RegisterType<IsDesignerOrAdminHandler>().As<IAuthorizationHandler>();
    }
}
