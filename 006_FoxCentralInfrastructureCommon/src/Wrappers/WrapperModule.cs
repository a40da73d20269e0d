/*
 * Registers IRegistryWrapper by platform: RegistryWrapper on Windows, FileRegistryWrapper
 * everywhere else.
 */
using Autofac;

namespace FoxCentral.Infrastructure.Common.Wrappers;

public class WrapperModule : Module
{
  protected override void Load(ContainerBuilder builder)
  {
    if (OperatingSystem.IsWindows()) builder.RegisterType<RegistryWrapper>().As<IRegistryWrapper>();
    else builder.RegisterType<FileRegistryWrapper>().As<IRegistryWrapper>();
  }
}
