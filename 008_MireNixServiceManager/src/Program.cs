/*
 * Entry point of the restart tool: it may swap the command-line arguments for a fixed development
 * set, builds the Autofac container with those arguments as the restart configuration, then
 * resolves RpaRestartApp and runs it to completion. RpaRestartApp waits briefly and then hands
 * control to the configuration step manager, which performs the steps.
 */
using FoxCentral.Infrastructure.Configuration;
using MireNix.ServiceManager.Managers;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Autofac;
using Autofac.Extensions.DependencyInjection;

namespace MireNix.ServiceManager;

public class Program
{
    private static void Main(string[] args)
    {
        var interceptedArgs = InterceptArgs(args);

        // Order matters here: Setup creates the builder, AddRestartConfiguration registers the
        // arguments before BuildRestartApp builds the container, and GetResult blocks Main until
        // Run finishes.
        RpaRestartAppBuilder.BuildRestartApp(RpaRestartAppBuilder.AddRestartConfiguration(RpaRestartAppBuilder.Setup(), interceptedArgs)).Run().GetAwaiter().GetResult();
    }

    private static string[] InterceptArgs(string[] args)
    {
        // Without a --developmentmode argument, matched ignoring case, the arguments pass through
        // unchanged.
        if (args.All(x => x.ToLowerInvariant() != "--developmentmode"))
        {
            return args;
        }

        // --down and --up are matched case-sensitively, and --down wins if both appear. Each
        // replaces all arguments with a fixed set, and the --up set swaps the --down set's old and
        // new thumbprints and ports. With neither flag, the arguments stay as given.
        if(args.Any(x => x == "--down"))
        {
            args = new[]
            {
                "--newserviceipaddress", "0.0.0.0",
                "--newthumbprint", "277F47D8B56C0BD9857FF0089F07B8A77F036082",
                "--newserviceport", "3001",
                "--newserviceuri", "https://localhost",
                "--oldthumbprint", "29caee4f790c2375ac815179b2f6df92a6ada6aa",
                "--oldserviceport", "443",
                "--oldserviceipaddress", "0.0.0.0",
                "--licensekeytype", "valid"
            };
        }
        else if (args.Any(x => x == "--up"))
        {
            args = new[]
            {
                "--newserviceipaddress", "0.0.0.0",
                "--newthumbprint", "29caee4f790c2375ac815179b2f6df92a6ada6aa",
                "--newserviceport", "443",
                "--newserviceuri", "https://rpa-server.corp.example",
                "--oldthumbprint", "277F47D8B56C0BD9857FF0089F07B8A77F036082",
                "--oldserviceport", "3001",
                "--oldserviceipaddress", "0.0.0.0",
                "--licensekeytype", "valid"
            };
        }

        return args;
    }
}

public class RpaRestartApp
{
    private readonly IConfigurationStepManager configurationStepManager;
    private readonly ILogger<RpaRestartApp> logger;

    public RpaRestartApp(ILoggerFactory loggerFactory, IConfigurationStepManager configurationStepManager)
    {
        this.configurationStepManager = configurationStepManager;
        this.logger = loggerFactory.CreateLogger<RpaRestartApp>();
    }

    public async Task Run()
    {
        // A fixed two-second pause comes before the steps run.
        await Task.Delay(2000);

        this.configurationStepManager.TryProcessSteps();
    }
}

public static class RpaRestartAppBuilder
{
    public static ContainerBuilder Setup()
    {
        // Both files are required, so a missing appsettings.json or configurationTargets.xml makes
        // Build throw; reloadOnChange is on for both.
        var configurationRoot = new ConfigurationBuilder()
            .AddJsonFile("appsettings.json", false, true)
            .AddXmlFile("configurationTargets.xml", false, true)
            .Build();

        var services = new ServiceCollection();

        var startup = new Startup(configurationRoot);

        startup.ConfigureServices(services);

        return startup.ConfigureContainer(services);
    }

    public static RpaRestartApp BuildRestartApp(this ContainerBuilder builder)
    {
        // Building the container here means no registrations can be added afterwards, and
        // GetRequiredService throws if RpaRestartApp cannot be resolved.
        return new AutofacServiceProvider(builder.Build()).GetRequiredService<RpaRestartApp>();
    }

    public static ContainerBuilder AddRestartConfiguration(this ContainerBuilder builder, string[] args) {
        // The configuration is created from args on first resolution and then shared by every
        // component that depends on it.
        builder.Register(context => new ServiceRestartConfiguration(args))
            .As<IServiceRestartConfiguration>()
            .SingleInstance();

        return builder;
    }
}
