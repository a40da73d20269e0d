/*
 * Wires logging and the Autofac container: ConfigureServices adds options and logging driven by
 * the Logging section, and ConfigureContainer copies those services into a new ContainerBuilder,
 * adds AppModule and exposes the configuration. RpaRestartAppBuilder.Setup calls the two in that
 * order.
 */
using Autofac;
using Autofac.Extensions.DependencyInjection;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.EventLog;

namespace MireNix.ServiceManager;

public class Startup
{
    public ILifetimeScope? AutoFacContainer { get; private set; }
    public IConfiguration Configuration { get; private set; }

    public Startup(IConfigurationRoot config)
    {
        this.Configuration = config ?? throw new ArgumentNullException(nameof(config));
    }

    public void ConfigureServices(IServiceCollection services)
    {
        services.AddOptions();
        services.AddLogging(logging =>
        {
            logging.AddConfiguration(this.Configuration.GetSection("Logging"));
            // Event log settings come from the EventLogSettings section and are null if it is
            // absent.
            // Off Windows the event log stand-in writes to the console.
            if (OperatingSystem.IsWindows()) logging.AddEventLog(this.Configuration.GetSection("EventLogSettings").Get<EventLogSettings>());
            else logging.AddProvider(new ConsoleEventLogLoggerProvider(this.Configuration.GetSection("EventLogSettings").Get<EventLogSettings>()));
        });
    }

    public ContainerBuilder ConfigureContainer(IServiceCollection services)
    {
        var builder = new ContainerBuilder();

        // Populate copies the collection as it stands, so ConfigureServices has to run first or
        // logging will be missing from the container.
        builder.Populate(services);
        builder.RegisterModule<AppModule>();
        // IConfiguration resolves to the same configuration root that was passed to the
        // constructor.
        builder.Register(context => this.Configuration).As<IConfiguration>();

        return builder;
    }
}
