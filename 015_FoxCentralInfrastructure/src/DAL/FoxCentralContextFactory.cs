using System;
using FoxCentral.Infrastructure.Common;
using FoxCentral.Infrastructure.Common.Autofac;
using FoxCentral.Infrastructure.Common.Helpers;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Design;
using Microsoft.EntityFrameworkCore.SqlServer.Infrastructure;
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Infrastructure.DAL
{
    /// <summary>
    /// Design-time factory for running Ef Core migrations
    /// </summary>
    public class FoxCentralContextFactory : BaseContextFactory, IDesignTimeDbContextFactory<FoxCentralContext>
    {
        /// <summary>
        /// Null when the parameterless constructor is used, as the EF Core design-time tools do;
        /// CreateDbContext then falls back to the raw connection string.
        /// </summary>
        private readonly IDatabaseHelper databaseHelper;

        /// <summary>
        /// Initializes a new instance of the <see cref="FoxCentralContextFactory"/> class.
        /// </summary>
        /// <param name="databaseHelper">Database helper.</param>
        /// <exception cref="ArgumentNullException">ArgumentNullException.</exception>
        public FoxCentralContextFactory(IDatabaseHelper databaseHelper)
        {
            this.databaseHelper = databaseHelper ?? throw new ArgumentNullException(nameof(databaseHelper));
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FoxCentralContextFactory"/> class.
        /// </summary>
        public FoxCentralContextFactory()
        { }

        /// <inheritdoc />
        public FoxCentralContext CreateDbContext(string[] args)
        {
            var optionsBuilder = new DbContextOptionsBuilder<FoxCentralContext>();
            var connectionString = Configuration.GetConnectionString("FoxCentralDb");

            // Without a helper the configured "FoxCentralDb" string is used as is; with one, the
            // helper may rewrite it before use.
            var dbConnectionString = databaseHelper != null ? databaseHelper.GetDbConnectionString("FoxCentralDb", connectionString) : connectionString;

            // Migrations live in the infrastructure assembly, so the tools must be told where to
            // find them.
            DbOptionUtil.UseProvider(optionsBuilder, dbConnectionString, Configuration, "FoxCentral.Infrastructure");

            return new FoxCentralContext(optionsBuilder.Options);
        }
    }
}
