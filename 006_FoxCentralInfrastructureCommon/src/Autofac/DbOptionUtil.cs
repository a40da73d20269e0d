using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Infrastructure.Common.Autofac
{
    public static class DbOptionUtil
    {
        /// <summary>
        /// The setting that picks the database: "PostgreSQL", or SQL Server when unset.
        /// </summary>
        public const string DatabaseProviderSetting = "DatabaseProvider";

        /// <summary>
        /// Builds SQL Server options (PostgreSQL ones where the configuration picks it) for the given context without any dependency injection.
        /// </summary>
        public static DbContextOptions<TContext> CreateOptions<TContext>(string connectionString, IConfiguration configuration = null) where TContext : DbContext
        {
            var optionsBuilder = new DbContextOptionsBuilder<TContext>();

            UseProvider(optionsBuilder, connectionString, configuration);

            return optionsBuilder.Options;
        }

        /// <summary>
        /// True where the configuration picks PostgreSQL.
        /// </summary>
        public static bool IsPostgreSql(IConfiguration configuration)
        {
            return string.Equals(configuration?[DatabaseProviderSetting], "PostgreSQL", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Points the options at the database the configuration picks.
        /// </summary>
        public static DbContextOptionsBuilder UseProvider(DbContextOptionsBuilder optionsBuilder, string connectionString, IConfiguration configuration, string migrationsAssembly = null)
        {
            if (IsPostgreSql(configuration))
            {
                // The model's DateTime values carry no UTC kind, as SQL Server's datetime2 takes them.
                AppContext.SetSwitch("Npgsql.EnableLegacyTimestampBehavior", true);
                return optionsBuilder.UseNpgsql(connectionString);
            }

            return optionsBuilder.UseSqlServer(connectionString, x => { if (migrationsAssembly != null) x.MigrationsAssembly(migrationsAssembly); });
        }
    }
}
