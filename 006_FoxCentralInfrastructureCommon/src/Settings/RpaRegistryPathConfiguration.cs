/*
 * Binds the "RpaRegistryPathConfiguration" configuration section to a settings object, built by
 * Autofac from the resolved IConfiguration on each resolve.
 */
using Autofac;
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Infrastructure.Common.Settings;

public class RpaRegistryPathConfiguration
{
    public string Manufacturer { get; set; }
    public string AppName { get; set; }
}

public class SettingsModule : Module
{
  protected override void Load(ContainerBuilder builder)
  {
    builder
      .Register(context => context.Resolve<IConfiguration>().GetSection("RpaRegistryPathConfiguration").Get<RpaRegistryPathConfiguration>())
      .As<RpaRegistryPathConfiguration>();
  }
}
