using Autofac;
using FoxCentral.Infrastructure.Common.Autofac;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Encryption;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Infrastructure.DAL;

/// <summary>
/// Registers the central database context and the key encryption it depends on.
/// </summary>
public class DatabaseModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.Register(context =>
            {
                // The null-forgiving operator suppresses the warning only. A missing entry still
                // yields null at runtime.
                string connectionString = context.Resolve<IConfiguration>().GetConnectionString("FoxCentralDb")!;

                // The raw configured string passes through the database helper before the options
                // are built.
                return new FoxCentralContext(DbOptionUtil.CreateOptions<FoxCentralContext>(context.Resolve<IDatabaseHelper>().GetDbConnectionString("FoxCentralDb", connectionString), context.Resolve<IConfiguration>()));
            })
            .As<DbContext>()
            .As<FoxCentralContext>()
            .InstancePerLifetimeScope();
        // Key encryption is registered here so that resolving the context never lacks its
        // encryption services; after the context, so that the central database is made first.
        builder.RegisterModule<KeyEncryptionModule>();
    }
}
