using Autofac;
using FoxCentral.Infrastructure.Common.Autofac;
using FoxCentral.Infrastructure.Common.Constants;
using FoxCentral.Infrastructure.Common.Helpers;
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Infrastructure.Encryption;

/// <summary>
/// Registers the keys database context that stores the data protection keys.
/// </summary>
public class KeyEncryptionModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.Register(context =>
            {
                string connectionString = context.Resolve<IConfiguration>().GetConnectionString(DbConnectionStringNames.FoxCentralKeysDb)!;

                return new KeysContext(DbOptionUtil.CreateOptions<KeysContext>(context.Resolve<IDatabaseHelper>().GetDbConnectionString(DbConnectionStringNames.FoxCentralKeysDb, connectionString), context.Resolve<IConfiguration>()));
            })
            .AsSelf()
            // As a DbContext the start's migration filter makes its database (the keys' table).
            .As<Microsoft.EntityFrameworkCore.DbContext>()
            .InstancePerLifetimeScope();
    }
}
