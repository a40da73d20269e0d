using Microsoft.Extensions.Configuration;
using System.Text.Json;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Web.SignalR;
using FoxCentral.Infrastructure.Configuration;

namespace FoxCentral.Web.Services;

/// <summary>
/// This is a web service for restart functionalities by Configurations.
/// </summary>
public class RestartService : IRestartService
{
    private readonly IProcessService processService;
    private readonly string pathToExe;
    private readonly IBotConnectionLookupService botConnectionService;
    private readonly ILogger<RestartService> logger;

    public RestartService(IProcessService processService, IConfiguration config, IBotConnectionLookupService botConnectionService, RpaStartupConfiguration startupConfig, ILoggerFactory loggerFactory)
    {
        this.processService = processService;
        this.botConnectionService = botConnectionService;
        // This is read once per instance, and it is quoted in the command so a path containing
        // spaces stays a single argument.
        this.pathToExe = config.GetSection("ServiceManagerExecutablePath").Get<string>();
        this.logger = loggerFactory.CreateLogger<RestartService>();
    }

    /// <summary>
    /// Function to set up RPA Central restart
    /// </summary>
    public async Task RestartRpaCentral(ServiceManagerConfigurationBuilder builder)
    {
        ServiceRestartConfiguration config = builder.Build();
        logger.LogDebug($"Restarting RPA Central with the following arguments: {config}");
        var command = $"\"{pathToExe}\" {config}";
        // Clients are told about the restart before the gate closes and before the process command
        // is queued.
        await botConnectionService.BroadcastRestartInitiatedEvent(config.NewConfiguration.GetOrigin());
        
        Action restartTask = async () => 
        {
            // Without delay here SignalR connection would be lost -> just queued RestartInitiated event wouldn't be sent
            await Task.Delay(5000); 
            processService.ExecuteCommand(command);
        };

        // The gate is blocked before the restart command runs.
        RestartGate.Block();
        // Because restartTask is an async Action, Task.Run completes at its first await. This
        // method therefore returns before the 5000 ms delay ends and the command executes.
        await Task.Run(restartTask);
    }
}
