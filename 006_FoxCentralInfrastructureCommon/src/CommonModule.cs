/*
 * Autofac module that bundles the provider, wrapper, settings and helper registrations, so a host
 * registers all four with one call.
 */
using Autofac;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.Common.Wrappers;

namespace FoxCentral.Infrastructure.Common;

public class CommonModule : Module
{
  protected override void Load(ContainerBuilder builder)
  {
    builder.RegisterModule<ProvidersModule>();
    builder.RegisterModule<WrapperModule>();
    builder.RegisterModule<SettingsModule>();
    builder.RegisterModule<HelpersModule>();
  }
}
