/*
 * Connects the bot to one SignalR hub and turns the hub's messages into .NET events. The
 * constructor builds the connection and registers every handler before any connect call. Work-item
 * and pre/post-task messages carry a status tag, which Raise stores in StatusTag before firing the
 * event. The Invoke methods send the bot's reports back: started reports pass the current tag, and
 * completed reports pass it followed by Complete(), which turns a "-S" tag into its "-C" form.
 * StartConnectionWithState seeds the tag so that reports made after a reconnect carry the stage
 * the bot was in.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using FoxCentral.Integration.Models;
using Microsoft.AspNetCore.SignalR.Client;
using Microsoft.Extensions.DependencyInjection;
using NorroVex;

namespace FoxCentral.Integration.Clients
{
    /// <summary>
    /// The bot's connection to RPA Central's hub (/foxhub). Server messages are raised as events;
    /// the Invoke methods report back, carrying the status tag of the last message received.
    /// </summary>
    public class FoxCentralClient
    {
        /// <summary>
        /// This is appended to the server URL as a relative segment, so the hub lives under
        /// whatever path the URL already has.
        /// </summary>
        private const string HubPath = "foxhub";
        // A tag names a stage and its state, e.g. "42PreT-S" (started); "-C" is its completion.
        private const string StartedSuffix = "-S";
        private const string CompletedSuffix = "-C";

        /// <summary>
        /// This is the only connection; every event and every Invoke method goes through it, and it
        /// reconnects on its own after a drop.
        /// </summary>
        private readonly HubConnection connection;

        public event EventHandler<WorkItemReceivedEventArgs> WorkItemReceiver;
        public event EventHandler<PrePostTaskEventArgs> JobInstancePreTaskReceiver;
        public event EventHandler<PrePostTaskEventArgs> JobInstancePostTaskReceiver;
        public event EventHandler PausedReceiver;
        public event EventHandler ContinuedReceiver;
        public event EventHandler CancelReceiver;
        public event EventHandler ResetBotReceiver;
        public event EventHandler<RestartEventArgs> RestartReceiver;
        public event EventHandler<StatusUpdateRequest> StatusUpdateRequestReceiver;

        public FoxCentralClient(string url, string machineName, string botVersion, string botName)
        {
            var hubUrl = new Uri(new Uri(url.EndsWith("/") ? url : url + "/"), HubPath);
            connection = new HubConnectionBuilder()
                .WithUrl(hubUrl, options =>
                {
                    // A null name is sent as an empty header value, so the header is always
                    // present.
                    options.Headers["Cytemex-FoxCentral-MachineName"] = machineName ?? "";
                    options.Headers["Cytemex-FoxCentral-BotVersion"] = botVersion ?? "";
                    options.Headers["Cytemex-FoxCentral-BotName"] = botName ?? "";
                    // On Windows the connection authenticates with the process's default
                    // credentials.
                    if (Environment.OSVersion.Platform == PlatformID.Win32NT)
                    {
                        options.UseDefaultCredentials = true;
                    }
                    else
                    {
                        // No Windows credentials here: answer the Basic challenge as DOMAIN\user, the
                        // session's domain where Windows keeps it (USERDOMAIN; Mono gives the host name).
                        options.Credentials = new NetworkCredential(
                            (Environment.GetEnvironmentVariable("USERDOMAIN") ?? Environment.UserDomainName) + "\\" + Environment.UserName, "");
                    }
                })
                .AddNewtonsoftJsonProtocol()
                .WithAutomaticReconnect()
                .Build();

            // For each tagged message, the second hub argument is the status tag, and Raise
            // records it before the subscribers run.
            connection.On<WorkItemReceivedEventArgs, string>(FoxCentralEvents.ReceiveWorkItemEventName,
                (args, tag) => Raise(WorkItemReceiver, args, tag));
            // The ids-only work item carries only WorkItemId and DataRow; the other fields of the
            // full args stay at their defaults. Both forms raise the same WorkItemReceiver.
            connection.On<WorkItemReceivedIdsEventArgs, string>(FoxCentralEvents.ReceiveWorkItemIdsEventName,
                (args, tag) => Raise(WorkItemReceiver,
                    new WorkItemReceivedEventArgs { WorkItemId = args.WorkItemId, DataRow = args.DataRow }, tag));
            connection.On<PrePostTaskEventArgs, string>(FoxCentralEvents.ReceiveJobInstancePreTaskEventName,
                (args, tag) => Raise(JobInstancePreTaskReceiver, args, tag));
            connection.On<PrePostTaskIdsEventArgs, string>(FoxCentralEvents.ReceiveJobInstancePreTaskIdsEventName,
                (args, tag) => Raise(JobInstancePreTaskReceiver, FromIds(args), tag));
            connection.On<PrePostTaskEventArgs, string>(FoxCentralEvents.ReceiveJobInstancePostTaskEventName,
                (args, tag) => Raise(JobInstancePostTaskReceiver, args, tag));
            connection.On<PrePostTaskIdsEventArgs, string>(FoxCentralEvents.ReceiveJobInstancePostTaskIdsEventName,
                (args, tag) => Raise(JobInstancePostTaskReceiver, FromIds(args), tag));
            // Control messages carry no tag, so they leave StatusTag unchanged.
            connection.On(FoxCentralEvents.PauseEventName, () => PausedReceiver?.Invoke(this, EventArgs.Empty));
            connection.On(FoxCentralEvents.ContinueEventName, () => ContinuedReceiver?.Invoke(this, EventArgs.Empty));
            connection.On(FoxCentralEvents.CancelEventName, () => CancelReceiver?.Invoke(this, EventArgs.Empty));
            connection.On(FoxCentralEvents.ResetBotEventName, () => ResetBotReceiver?.Invoke(this, EventArgs.Empty));
            connection.On<RestartEventArgs>(FoxCentralEvents.RestartRpaEventName,
                args => RestartReceiver?.Invoke(this, args));
            connection.On<StatusUpdateRequest>(FoxCentralEvents.StatusUpdateRequestEventName,
                request => StatusUpdateRequestReceiver?.Invoke(this, request));
        }

        /// <summary>Tag of the stage the bot is in, as RPA Central last sent or the bot last reported.</summary>
        public string StatusTag { get; private set; } = "";

        /// <summary>
        /// Connecting and Reconnecting, and any other hub state, are reported as
        /// AttemptingReconnect.
        /// </summary>
        public ConnectionState ConnectionState
        {
            get
            {
                switch (connection.State)
                {
                    case HubConnectionState.Connected:
                        return ConnectionState.Connected;
                    case HubConnectionState.Disconnected:
                        return ConnectionState.Disconnected;
                    default:
                        return ConnectionState.AttemptingReconnect;
                }
            }
        }

        /// <summary>
        /// StatusTag keeps whatever value it held before the call.
        /// </summary>
        public Task StartConnection() => connection.StartAsync();

        /// <summary>Reconnects keeping the stage the bot was in, so later reports carry its tag.</summary>
        public Task StartConnectionWithState(string statusTag)
        {
            // Null becomes "" so that Complete's EndsWith never runs on null.
            StatusTag = statusTag ?? "";
            return connection.StartAsync();
        }

        public Task CloseConnection() => connection.StopAsync();

        public Task InvokeJobInstancePreTaskStarted(int jobInstanceId) =>
            connection.InvokeAsync("JobInstancePreTaskStarted", jobInstanceId, StatusTag);

        /// <summary>
        /// For example, with StatusTag "42PreT-S" this sends "42PreT-S" and then "42PreT-C", and
        /// StatusTag is left as "42PreT-C".
        /// </summary>
        public Task InvokeJobInstancePreTaskCompleted(int jobInstanceId) =>
            connection.InvokeAsync("JobInstancePreTaskCompleted", jobInstanceId, StatusTag, Complete());

        public Task InvokeJobInstancePostTaskStarted(int jobInstanceId) =>
            connection.InvokeAsync("JobInstancePostTaskStarted", jobInstanceId, StatusTag);

        public Task InvokeJobInstancePostTaskCompleted(int jobInstanceId, List<CVar> outputVars) =>
            connection.InvokeAsync("JobInstancePostTaskCompleted", jobInstanceId, StatusTag, Complete(), outputVars);

        public Task InvokeWorkItemStarted(int workItemId) =>
            connection.InvokeAsync("WorkItemStarted", workItemId, StatusTag);

        /// <summary>
        /// The records default to null and are passed through unchanged.
        /// </summary>
        public Task InvokeWorkItemCompleted(int workItemId, IEnumerable<CRecord> records = null) =>
            connection.InvokeAsync("WorkItemCompleted", workItemId, StatusTag, Complete(), records);

        /// <summary>
        /// Errored and skipped reports send no tag and do not call Complete, so StatusTag keeps its
        /// started form.
        /// </summary>
        public Task InvokeWorkItemErrored(int workItemId, string errorMessage, IEnumerable<CRecord> records = null) =>
            connection.InvokeAsync("WorkItemErrored", workItemId, errorMessage, records);

        public Task InvokeWorkItemSkipped(int workItemId, IEnumerable<CRecord> records = null) =>
            connection.InvokeAsync("WorkItemSkipped", workItemId, records);

        public Task InvokeWorkItemPaused(int workItemId) => connection.InvokeAsync("WorkItemPaused", workItemId);

        public Task InvokeWorkItemResumed(int workItemId) => connection.InvokeAsync("WorkItemResumed", workItemId);

        public Task InvokeTaskCompleted(int workItemId, string taskId) =>
            connection.InvokeAsync("TaskCompleted", workItemId, taskId);

        public Task InvokeActionCompleted(int workItemId, string actionId) =>
            connection.InvokeAsync("ActionCompleted", workItemId, actionId);

        /// <summary>
        /// The tag is not sent; the whole BotStatusUpdate goes as the only argument.
        /// </summary>
        public Task InvokeStatusUpdateEmitted(BotStatusUpdate statusUpdate) =>
            connection.InvokeAsync("StatusUpdateEmitted", statusUpdate);

        public Task InvokeResetCompleted() => connection.InvokeAsync("ResetCompleted");

        private void Raise<T>(EventHandler<T> handler, T args, string statusTag)
        {
            // The tag is set before the handler runs, so a handler that reports straight away
            // already sends the new tag.
            StatusTag = statusTag ?? "";
            handler?.Invoke(this, args);
        }

        /// <summary>
        /// The tag that marks the current stage complete; it becomes the current tag. Called after
        /// StatusTag in an argument list (arguments run left to right), so the reply carries the
        /// started tag and the completed one.
        /// </summary>
        private string Complete()
        {
            // A tag that does not end in "-S" is returned as it is. For example, "42PreT-C" or ""
            // is unchanged, so a second call after completion sends the same tag again.
            if (StatusTag.EndsWith(StartedSuffix))
            {
                // For "7PostT-S", this cuts the two-character suffix and appends "-C", giving
                // "7PostT-C".
                StatusTag = StatusTag.Substring(0, StatusTag.Length - StartedSuffix.Length) + CompletedSuffix;
            }
            return StatusTag;
        }

        /// <summary>
        /// The ids-only form names the job in BotflowId; the botflow itself is fetched by the bot.
        /// </summary>
        private static PrePostTaskEventArgs FromIds(PrePostTaskIdsEventArgs args) =>
            new PrePostTaskEventArgs
            {
                JobId = args.BotflowId,
                JobInstanceId = args.JobInstanceId,
                BotflowId = args.BotflowContentId,
                DataRow = new[] { CRecord.Empty() },
                InputVariables = new List<CVar>()
            };
    }
}
