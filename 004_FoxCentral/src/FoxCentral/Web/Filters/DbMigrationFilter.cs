/*
 * Brings each registered DbContext's database up to date as a startup filter, before the rest of
 * the pipeline is configured. The FoxCentral context may first be dropped. It is then migrated on
 * SQL Server or created from the model on PostgreSQL, and its Settings row records the
 * fresh-install and designer-access flags. Other contexts are migrated, or created on PostgreSQL.
 * A failure writes its message and stack trace to a text file and is rethrown, which stops
 * startup.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Linq;

using Microsoft.AspNetCore.Builder;
using Microsoft.AspNetCore.Hosting;
using Microsoft.EntityFrameworkCore;
using Microsoft.EntityFrameworkCore.Infrastructure;
using Microsoft.EntityFrameworkCore.Storage;
using Microsoft.Extensions.Configuration;

using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Common.Autofac;
using FoxCentral.Domain;

namespace FoxCentral.Web.Filters
{
    public class DbMigrationFilter : IStartupFilter
    {
        private readonly IConfiguration configuration;
        private readonly IEnumerable<DbContext> dbContexts;

        public DbMigrationFilter(IConfiguration configuration, IEnumerable<DbContext> dbContexts)
        {
            this.configuration = configuration;
            this.dbContexts = dbContexts;
        }

        /// <summary>
        /// All database work runs synchronously inside Configure, and next is returned unchanged,
        /// so the filter adds no middleware of its own.
        /// </summary>
        public Action<IApplicationBuilder> Configure(Action<IApplicationBuilder> next)
        {
            foreach (var context in dbContexts)
            {
                try
                {
                    if (context is FoxCentralContext)
                    {
                        // When DeleteDatabaseOnStartup is true the database is dropped, so the
                        // checks below then see a fresh install.
                        if (configuration.GetValue<bool>("DeleteDatabaseOnStartup"))
                        {
                            context.Database.EnsureDeleted();
                        }

                        // Must run before Migrate(), because migrating creates the history table
                        // that this check looks for. The migrations are SQL Server's: on PostgreSQL
                        // the schema is made from the model on an empty database.
                        var isPostgreSql = DbOptionUtil.IsPostgreSql(configuration);
                        // EnsureCreated returns true when it had to create the database or its
                        // tables, and that result stands for a fresh install.
                        var wasFreshInstallation = isPostgreSql ? context.Database.EnsureCreated() : IsFreshInstall(context);
                        if (!isPostgreSql) context.Database.Migrate();
                        // Only the Settings row with Id 1 is read; if that row is missing, no
                        // flags are written.
                        var settings = context.Set<Settings>().FirstOrDefault(s => s.Id == 1);

                        if (settings != null)
                        {
                            // WasFreshInstall is only ever set to true here, never cleared, so
                            // later restarts keep it.
                            if (wasFreshInstallation && !settings.WasFreshInstall)
                            {
                                settings.WasFreshInstall = true;
                                context.SaveChanges();
                            }

                            // This runs once on an upgraded database, because
                            // HasUpdatedDesignerAccessFlag is set afterwards and blocks any
                            // repeat.
                            if(!wasFreshInstallation && !settings.HasUpdatedDesignerAccessFlag)
                            {
                                // Designer access is switched off only for databases that were
                                // never fresh installs. For example, AllowDesignerAccessToRPAC
                                // true with WasFreshInstall false becomes false, while a
                                // fresh-install database keeps true.
                                if(settings.AllowDesignerAccessToRPAC && !settings.WasFreshInstall)
                                {
                                    settings.AllowDesignerAccessToRPAC = false;
                                }
                                settings.HasUpdatedDesignerAccessFlag = true;
                                context.SaveChanges();
                            }
                        }
                    }
                    else if (DbOptionUtil.IsPostgreSql(configuration))
                    {
                        // The keys may share the database made above: EnsureCreated then makes
                        // nothing, and their tables are made beside the others (once: 42P07 is
                        // "already exists").
                        if (!context.Database.EnsureCreated())
                        {
                            try { context.GetService<IRelationalDatabaseCreator>().CreateTables(); }
                            catch (Npgsql.PostgresException e) when (e.SqlState == "42P07") { }
                        }
                    }
                    else
                    {
                        // Every other context on SQL Server applies its own migrations.
                        context.Database.Migrate();
                    }
                }
                catch (Exception e)
                {
                    using StreamWriter outputFile =
                        new StreamWriter(
                            $"{context.Database.GetDbConnection().Database}-{DateTimeOffset.Now.Ticks}-MigrationErrorLogs.txt");
                    // The log path is relative, so the file lands in the process's current
                    // directory. The writer is disposed as the throw leaves the block, and the
                    // bare throw keeps the original stack trace.
                    outputFile.WriteLine("Message:");
                    outputFile.WriteLine(e.Message);
                    outputFile.WriteLine("Stack Trace:");
                    outputFile.WriteLine(e.StackTrace);
                    throw;
                }
            }
            return next;
        }

        /// <summary>
        /// Treats the database as fresh when no __EFMigrationsHistory table is found in any schema.
        /// It also counts as fresh when opening the connection or running the query throws.
        /// </summary>
        private bool IsFreshInstall(DbContext db)
        {
            try
            {
                DbConnection conn = db.Database.GetDbConnection();
                conn.Open();
                using var cmd = conn.CreateCommand();

                cmd.CommandText = @"
                                  SELECT COUNT(*) 
                                  FROM INFORMATION_SCHEMA.TABLES 
                                  WHERE TABLE_NAME = '__EFMigrationsHistory'";

                int count = (int)(cmd.ExecuteScalar() ?? 0);

                return count == 0;
            }
            catch
            {
                return true;
            }
        }
    }
}
