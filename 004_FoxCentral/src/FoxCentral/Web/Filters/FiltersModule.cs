/*
 * An Autofac module that registers DbMigrationFilter as an IStartupFilter, so the host runs the
 * database setup at startup.
 */
using Autofac;

using Microsoft.AspNetCore.Hosting;


using ILogger = Microsoft.Extensions.Logging.ILogger;

namespace FoxCentral.Web.Filters
{
    public class FiltersModule :Module
    {

        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterType<DbMigrationFilter>().As<IStartupFilter>();
        }
    }
}
