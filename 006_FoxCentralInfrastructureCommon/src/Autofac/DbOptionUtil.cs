using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.Common.Autofac
{
    public static class DbOptionUtil
    {
        /// <summary>
        /// Builds SQL Server options for the given context without any dependency injection.
        /// </summary>
        public static DbContextOptions<TContext> CreateOptions<TContext>(string connectionString) where TContext : DbContext
        {
            var optionsBuilder = new DbContextOptionsBuilder<TContext>();

            optionsBuilder.UseSqlServer(connectionString);

            return optionsBuilder.Options;
        }
    }
}
