/*
 * Registers the user validation as its interface, with a new instance for each resolve.
 */
using Autofac;

namespace FoxCentral.Infrastructure.Validations;

internal class ValidationsModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterType<FoxCentralUserValidation>().As<IFoxCentralUserValidation>();
    }
}
