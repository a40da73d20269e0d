/*
 * Keeps an in-memory registry of connected bots and uses it to push SignalR messages to one bot's
 * hub connection. The registry key is the machine name followed by the user name. AddConnection
 * records a bot's hub connection id under that key, and RemoveConnection drops the entry by
 * connection id. Every targeted send rebuilds the same key to find the connection id, resolves
 * IHubContext<FoxHub> from a fresh DI scope, builds an event-args object and calls SendAsync with
 * a fixed client method name. Pre-task and post-task sends go through two private helpers, and
 * send failures are logged and rethrown to the caller.
 */
using System.Collections.Concurrent;
using FoxCentral.Domain;
using FoxCentral.Integration.Models;
using FoxCentral.Web.Analytics;
using NorroVex;
using Microsoft.AspNetCore.SignalR;

namespace FoxCentral.Web.SignalR;

/// <summary>
/// All connection state lives in the dictionary field. It covers only connections registered in
/// this process and starts empty whenever the service is constructed.
/// </summary>
public class BotConnectionLookupService : IBotConnectionLookupService
{
  // A dictionary with a string key (the bot machine name and user name)
  // and a bot hub connection id
  public readonly ConcurrentDictionary<string, BotKeyInfo> currentBotConnections = new();

  /// <summary>
  /// Used only to record a botflow start event after a pre-task send.
  /// </summary>
  private readonly IAnalyticsClient analyticsClient;
  /// <summary>
  /// Root provider. Each send method creates its own scope from it to resolve the hub context.
  /// </summary>
  private readonly IServiceProvider services;
  private readonly ILogger<BotConnectionLookupService> logger;

  public BotConnectionLookupService(
    IServiceProvider services,
    IAnalyticsClient analyticsClient,
    ILoggerFactory loggerFactory)
  {
    // Null dependencies fail here, at construction, rather than later at the first send.
    this.services = services ?? throw new ArgumentNullException(nameof(services));
    this.analyticsClient = analyticsClient ?? throw new ArgumentNullException(nameof(analyticsClient));
    // The parameter is reassigned only so it can be null-checked before the typed logger is
    // created from it.
    loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
    logger = loggerFactory.CreateLogger<BotConnectionLookupService>();
  }

  public void AddConnection(Bot bot, string connectionId)
  {
    // Example key: MachineName "PC01" and UserName "alice" give "PC01alice". A reconnect from the
    // same bot removes the old entry, so the newest hub connection id wins.
    if (currentBotConnections.ContainsKey(bot.MachineName + bot.UserName))
    {
      BotKeyInfo connection = new();
      // The removed value is discarded. The object created on the line above is overwritten by the
      // out parameter.
      currentBotConnections.Remove(bot.MachineName + bot.UserName, out connection);
      logger.LogInformation($"This bot connection already exists ({bot.MachineName}{bot.UserName}). Removing this key to add the new connection.");
    }

    // TryAdd returns false only if the key exists again, which can happen when another caller adds
    // the same key between the removal and this call. The entry then holds that caller's
    // connection.
    var connectionAdded = currentBotConnections.TryAdd(bot.MachineName + bot.UserName,
                                                       new BotKeyInfo
                                                       {
                                                         BotId = bot.Id,
                                                         HubConnectionId = connectionId,
                                                         BotName = bot.MachineName + bot.UserName
                                                       });

    // The outcome is only logged. The method returns void, so callers cannot tell whether the add
    // succeeded.
    if (connectionAdded)
    {
      logger.LogInformation($"Successfully added Bot connection to the dictionary. [BotID: {bot.Id}], [HubConnectionId: {connectionId}], [BotName: {bot.MachineName}{bot.UserName}].");
    }
    else
    {
      logger.LogInformation($"Failed to add Bot connection to the dictionary. [BotID: {bot.Id}], [HubConnectionId: {connectionId}], [BotName: {bot.MachineName}{bot.UserName}].");
    }
  }

  /// <summary>
  /// Given the connection id of a bot, this function removes the bot machine id from the dictionary
  /// </summary>
  public bool RemoveConnection(string connectionId)
  {
    // This is a linear scan of all entries, because the dictionary is keyed by bot name, not by
    // connection id. With no match, FirstOrDefault yields a default KeyValuePair whose Key is
    // null.
    var removedConnection = currentBotConnections.FirstOrDefault(x => x.Value.HubConnectionId == connectionId);

    if (removedConnection.Key != null)
    {
      // The TryRemove result is ignored. If another caller removed the same key in the meantime,
      // this still returns true.
      currentBotConnections.TryRemove(removedConnection.Key, out _);
      return true;
    }

    return false;
  }

  /// <summary>
  /// The parameters come in user-then-machine order, but the key is built machine first, matching
  /// AddConnection. Building it the other way would never match an entry.
  /// </summary>
  public bool BotConnected(string userName, string machineName)
  {
    return currentBotConnections.ContainsKey(machineName + userName);
  }

  public IEnumerable<int> GetConnectedBotIds()
  {
    // This is a lazily evaluated query over the live dictionary. It reads the entries when the
    // caller enumerates it, so it reflects changes made after this method returns.
    return from x in currentBotConnections select x.Value.BotId;
  }

  public int GetBotIdByConnectionId(string connectionId)
  {
    // Because this uses First, an unregistered connection id throws InvalidOperationException
    // instead of returning a default id.
    return currentBotConnections.First(x => x.Value.HubConnectionId == connectionId).Value.BotId;
  }

  public async Task SendStartWorkItemEventAsync(string userName,
                                                string machineName,
                                                int workItemId,
                                                string projectFileJson,
                                                CRecord[] cRecord,
                                                string statusTag)
  {
    // Logged before any lookup, so the attempt appears in the log even when the send fails.
    logger.LogInformation($"Initiating work-item event on remote bot {userName}/{machineName} for work Item {workItemId}");

    try
    {
      // The scope is disposed when the method ends, after the awaited send has completed.
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();
      // Carries the project file JSON and the data records to the client's ReceiveWorkItem
      // handler.
      var workItemReceivedEventArgs = new WorkItemReceivedEventArgs
      {
        DataRow = cRecord,
        ProjectFileJson = projectFileJson,
        WorkItemId = workItemId
      };
      // The dictionary indexer throws KeyNotFoundException when the bot is not registered. The
      // TryGetValue-based sends below only warn in that case. Here the exception is caught, logged
      // and rethrown. statusTag goes to the client as a second argument.
      await hubContext.Clients.Client(currentBotConnections[machineName + userName].HubConnectionId)
                      .SendAsync("ReceiveWorkItem", workItemReceivedEventArgs, statusTag);
    }
    catch (Exception e)
    {
      logger.LogError($"Send start work item event encountered an error: {e.Message}, {e.StackTrace}");
      // A bare throw keeps the original stack trace for the caller.
      throw;
    }
  }

  public async Task SendStartWorkItemIdsEventAsync(string userName,
                                                string machineName,
                                                int workItemId,
                                                int jobInstanceId,
                                                int botflowId,
                                                CRecord[] cRecord,
                                                string statusTag)
  {
    logger.LogInformation($"Initiating work-item event on remote bot {userName}/{machineName} for work Item {workItemId}");

    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();
      // The Ids variant sends the job instance and botflow ids with the data records instead of
      // the project file JSON.
      var workItemReceivedEventArgs = new WorkItemReceivedIdsEventArgs
      {
        DataRow = cRecord,
        JobInstanceId = jobInstanceId,
        JobBotflowId = botflowId,
        WorkItemId = workItemId
      };
      // Same lookup as the JSON variant: an unregistered bot throws, and the exception is logged
      // and rethrown.
      await hubContext.Clients.Client(currentBotConnections[machineName + userName].HubConnectionId)
                      .SendAsync("ReceiveWorkItemIds", workItemReceivedEventArgs, statusTag);
    }
    catch (Exception e)
    {
      logger.LogError($"Send start work item IDs event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

  public async Task SendStartJobInstancePreTaskEventAsync(string userName,
                                                          string machineName,
                                                          int jobId,
                                                          string projectFileJson,
                                                          int jobInstanceId,
                                                          int botId,
                                                          int botflowId,
                                                          string statusTag,
                                                          List<CVar>? cVars)
  {
    logger.LogInformation($"Initiating pre-task on remote bot {userName}/{machineName} for jobInstance {jobInstanceId}");

    // The data row is an array holding one empty record, so the client receives a one-element
    // array rather than null.
    var b = new[] {CRecord.Empty()};
    await SendPrePostTaskEventAsync("ReceiveWorkItemPreTask",
                                    userName, machineName, jobId, jobInstanceId, botflowId, projectFileJson, b,
                                    statusTag, cVars);

    // Reached only when the helper returns normally. A thrown send skips the event. A bot missing
    // from the dictionary only triggers a warning in the helper, so the event is still recorded in
    // that case.
    analyticsClient.BotflowStartEvent(jobInstanceId, botId, botflowId);
  }

  public async Task SendStartJobInstancePreTaskIdsEventAsync(string userName,
                                                          string machineName,
                                                          int jobId,
                                                          int jobInstanceId,
                                                          int botId,
                                                          int botflowId,
                                                          string statusTag)
  {
    logger.LogInformation($"Initiating pre-task on remote bot {userName}/{machineName} for jobInstance {jobInstanceId}");

    // No project JSON, data row or input variables are sent here; the client gets ids only.
    await SendPrePostTaskIdsEventAsync("ReceiveWorkItemPreTaskIds",
                                    userName, machineName, jobId, jobInstanceId, botflowId,
                                    statusTag);

    // Same ordering as the JSON pre-task: the event is recorded after the send returns, including
    // when the bot was not found.
    analyticsClient.BotflowStartEvent(jobInstanceId, botId, botflowId);
  }

  public async Task SendStartJobInstancePostTaskEventAsync(string userName,
                                                           string machineName,
                                                           int jobId,
                                                           string projectFileJson,
                                                           int jobInstanceId,
                                                           int botflowId,
                                                           string statusTag)
  {
    logger.LogInformation($"Initating post-task on remote bot {userName}/{machineName} for jobInstance {jobInstanceId}");

    var b = new[] { CRecord.Empty() };
    // cVars is omitted, so the helper's default of null becomes InputVariables in the post-task
    // args.
    await SendPrePostTaskEventAsync("ReceiveWorkItemPostTask",
                                    userName, machineName, jobId, jobInstanceId, botflowId, projectFileJson, b,
                                    statusTag);
  }

  public async Task SendStartJobInstancePostTaskIdsEventAsync(string userName,
                                                           string machineName,
                                                           int jobId,
                                                           int jobInstanceId,
                                                           int botflowId,
                                                           string statusTag)
  {
    logger.LogInformation($"Initating post-task on remote bot {userName}/{machineName} for jobInstance {jobInstanceId}");

    await SendPrePostTaskIdsEventAsync("ReceiveWorkItemPostTaskIds",
                                    userName, machineName, jobId, jobInstanceId, botflowId,
                                    statusTag);
  }

  /// <summary>
  /// Notifies clients of the new hosting origin through the RestartRpaCentral method.
  /// </summary>
  public async Task BroadcastRestartInitiatedEvent(string newRpaCentralOrigin)
  {
    var restartEvent = new RestartEventArgs
    {
      NewRpaHostingUrl = newRpaCentralOrigin
    };
    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();
      // If the hub context cannot be resolved, nothing is sent and the method returns without an
      // error or a log entry.
      if (hubContext != null)
      {
        // Goes to every client connected to FoxHub. The bot registry is not consulted.
        await hubContext.Clients.All.SendAsync("RestartRpaCentral", restartEvent);
      }

    }
    catch (Exception e)
    {
      logger.LogError($"Broadcast restart initiated event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

  /// <summary>
  /// Asks one registered bot to pause. An unknown bot produces a warning, not an exception.
  /// </summary>
  public void SendPauseEvent(string userName, string machineName)
  {
    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();
      if (currentBotConnections.TryGetValue(machineName + userName, out var connectionInfo))
      {
        hubContext.Clients.Client(connectionInfo.HubConnectionId).SendAsync("Pause");
      }
      else
      {
        logger.LogWarning($"Tried to send a PauseEvent to bot {machineName}-{userName} but no connection was found.");
      }
    }
    catch (Exception e)
    {
      logger.LogError($"Send pause event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

  /// <summary>
  /// Arguments are validated before logging, so invalid calls throw without writing the info log
  /// line.
  /// </summary>
  public async Task SendStatusUpdateRequest(string userName, string machineName, StatusUpdateRequest updateRequest)
  {
    if (updateRequest == null)
      throw new ArgumentNullException(nameof(updateRequest));
    // Whitespace-only names are rejected as well as null and empty ones.
    if (string.IsNullOrWhiteSpace(userName))
      throw new ArgumentException("userName cannot be null or empty");
    if (string.IsNullOrWhiteSpace(machineName))
      throw new ArgumentException("machineName cannot be null or empty");

    logger.LogInformation("Requesting a status update from bot " + machineName + "-" + userName);

    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();
      // An unregistered bot is logged as a warning, and the method completes normally.
      if (currentBotConnections.TryGetValue(machineName + userName, out var connectionInfo))
      {
        // The send is awaited, so a failure here reaches the catch below and is rethrown.
        await hubContext.Clients.Client(connectionInfo.HubConnectionId).SendAsync("StatusUpdateRequest", updateRequest);
      }
      else
      {
        logger.LogWarning($"Tried to send a StatusUpdateRequest to bot {machineName}-{userName} but no connection was found.");
      }
    }
    catch (Exception e)
    {
      logger.LogError($"Send status update event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

  /// <summary>
  /// Asks one registered bot to continue. The lookup and warning behaviour match SendPauseEvent.
  /// </summary>
  public void SendContinueEvent(string userName, string machineName)
  {
    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();
      if (currentBotConnections.TryGetValue(machineName + userName, out var connectionInfo))
      {
        hubContext.Clients.Client(connectionInfo.HubConnectionId).SendAsync("Continue");
      }
      else
      {
        logger.LogWarning($"Tried to send a ContinueEvent to bot {machineName}-{userName} but no connection was found.");
      }
    }
    catch (Exception e)
    {
      logger.LogError($"Send continue event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

  /// <summary>
  /// Asks one registered bot to cancel. An unknown bot produces only a warning.
  /// </summary>
  public void SendCancelEvent(string userName, string machineName)
  {
    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();
      if (currentBotConnections.TryGetValue(machineName + userName, out var connectionInfo))
      {
        hubContext.Clients.Client(connectionInfo.HubConnectionId).SendAsync("Cancel");
      }
      else
      {
        logger.LogWarning($"Tried to send a CancelEvent to bot {machineName}-{userName} but no connection was found.");
      }
    }
    catch (Exception e)
    {
      logger.LogError($"Send cancel event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

  /// <summary>
  /// Asks one registered bot to reset. The lookup and warning behaviour match the other control
  /// events.
  /// </summary>
  public void SendResetBotEvent(string userName, string machineName)
  {
    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();
      if (currentBotConnections.TryGetValue(machineName + userName, out var connectionInfo))
      {
        hubContext.Clients.Client(connectionInfo.HubConnectionId).SendAsync("ResetBot");
      }
      else
      {
        logger.LogWarning($"Tried to send a ResetBot event to bot {machineName}-{userName} but no connection was found.");
      }
    }
    catch (Exception e)
    {
      logger.LogError($"Send reset event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

  /// <summary>
  /// Shared by the pre-task and post-task JSON sends. eventName selects the client handler, and
  /// cVars defaults to null when the caller has no input variables.
  /// </summary>
  private async Task SendPrePostTaskEventAsync(string eventName,
                                               string userName,
                                               string machineName,
                                               int jobId,
                                               int jobInstanceId,
                                               int botflowId,
                                               string projectFileJson,
                                               CRecord[] cRecord,
                                               string statusTag,
                                               List<CVar> cVars = null)
  {
    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();

      // The args are built before the lookup, so they are created even when the bot turns out to
      // be unregistered.
      var prepostTaskEventArgs = new PrePostTaskEventArgs
      {
        JobId = jobId,
        DataRow = cRecord,
        ProjectFileJson = projectFileJson,
        JobInstanceId = jobInstanceId,
        InputVariables = cVars,
        BotflowId = botflowId
      };

      // A missing bot causes only a warning and a normal return. This differs from the work-item
      // sends, which throw through the indexer.
      if (currentBotConnections.TryGetValue(machineName + userName, out var connectionInfo))
      {
        await hubContext.Clients.Client(connectionInfo.HubConnectionId)
                        .SendAsync(eventName, prepostTaskEventArgs, statusTag);
      }
      else
      {
        logger.LogWarning($"Tried to send a {eventName} event to bot {machineName}-{userName} but no connection was found.");
      }
    }
    catch (Exception e)
    {
      logger.LogError($"Send prepost task event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

  /// <summary>
  /// Shared by the pre-task and post-task Ids sends. It sends an id-only payload under the given
  /// event name.
  /// </summary>
  private async Task SendPrePostTaskIdsEventAsync(string eventName,
                                               string userName,
                                               string machineName,
                                               int jobId,
                                               int jobInstanceId,
                                               int botflowId,
                                               string statusTag)
  {
    try
    {
      using var scope = services.CreateScope();
      var hubContext = scope.ServiceProvider.GetService<IHubContext<FoxHub>>();

      var prepostTaskEventArgs = new PrePostTaskIdsEventArgs
        { BotflowId = jobId, JobInstanceId = jobInstanceId, BotflowContentId = botflowId };

      // Same lookup rule as the JSON helper: warn and return when no connection is registered.
      if (currentBotConnections.TryGetValue(machineName + userName, out var connectionInfo))
      {
        await hubContext.Clients.Client(connectionInfo.HubConnectionId)
          .SendAsync(eventName, prepostTaskEventArgs, statusTag);
      }
      else
      {
        logger.LogWarning($"Tried to send a {eventName} event to bot {machineName}-{userName} but no connection was found.");
      }
    }
    catch (Exception e)
    {
      logger.LogError($"Send prepost task IDs event encountered an error: {e.Message}, {e.StackTrace}");
      throw;
    }
  }

}

/// <summary>
/// The value stored per registry key, linking the bot's database id to its current hub connection.
/// </summary>
public class BotKeyInfo
  {
    /// <summary>
    /// The unique identifier of the RPA bot
    /// </summary>
    public int BotId { get; set; }
    /// <summary>
    /// Hub connection between the RPAcentral and the RPA bot
    /// </summary>
    public string HubConnectionId { get; set; }

    /// <summary>
    /// Holds the same machine-plus-user string that is used as the dictionary key.
    /// </summary>
    public string BotName { get; set; }
  }
