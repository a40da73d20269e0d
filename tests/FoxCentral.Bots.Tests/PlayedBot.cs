using System.Collections.Concurrent;
using FoxCentral.Integration.Clients;
using FoxCentral.Integration.Models;
using FoxCentral.Integration.Models.Constants;
using NorroVex;

namespace FoxCentral.Bots.Tests;

/// <summary>
/// A bot played through FoxCentralClient: it reports each stage as Foxtrot does and records what
/// RPA Central sent. Replies run off the client's receive loop (a handler must not wait on an
/// invocation). Work items whose record holds "error" or "skip" are reported so.
/// </summary>
public class PlayedBot
{
    public ConcurrentQueue<string> Received { get; } = new();

    /// <summary>The work messages received, in order (without the status checks).</summary>
    public string[] Work => Received.Where(m => !m.StartsWith("Status")).ToArray();
    public PrePostTaskEventArgs PreTask { get; private set; }
    public FoxCentralClient Client { get; }

    /// <summary>What the bot reports to a status check: the stage it is in.</summary>
    private volatile BotProcessingStatus status = BotProcessingStatus.Idle;

    public PlayedBot(FoxCentralClient client)
    {
        Client = client;
        client.JobInstancePreTaskReceiver += (_, e) => Reply(e, "PreTask", async () =>
        {
            await client.InvokeJobInstancePreTaskStarted(e.JobInstanceId);
            await client.InvokeJobInstancePreTaskCompleted(e.JobInstanceId);
        });
        client.WorkItemReceiver += (_, e) => Reply("WorkItem", async () =>
        {
            var value = string.Join(",", e.DataRow?.Select(r => r?.Value?.Value) ?? Array.Empty<object>());
            status = BotProcessingStatus.Working;
            await client.InvokeWorkItemStarted(e.WorkItemId);
            if (value.Contains("error"))
            {
                status = BotProcessingStatus.Error;
                await client.InvokeWorkItemErrored(e.WorkItemId, "failed on " + value, e.DataRow);
            }
            else if (value.Contains("skip")) await client.InvokeWorkItemSkipped(e.WorkItemId, e.DataRow);
            else await client.InvokeWorkItemCompleted(e.WorkItemId, e.DataRow);
        });
        client.JobInstancePostTaskReceiver += (_, e) => Reply("PostTask", async () =>
        {
            var total = new CVar { Name = "Total", OutputVariable = true };
            total.SetValue(3, CVar.genmVariableDataType.Lng);
            status = BotProcessingStatus.PostTask;
            await client.InvokeJobInstancePostTaskStarted(e.JobInstanceId);
            await client.InvokeJobInstancePostTaskCompleted(e.JobInstanceId, new List<CVar> { total });
            status = BotProcessingStatus.Idle;
        });
        client.PausedReceiver += (_, _) => Received.Enqueue("Pause");
        client.ContinuedReceiver += (_, _) => Received.Enqueue("Continue");
        client.CancelReceiver += (_, _) => Received.Enqueue("Cancel");
        client.RestartReceiver += (_, e) => Received.Enqueue("Restart " + e.NewRpaHostingUrl);
        client.ResetBotReceiver += (_, _) => Reply("ResetBot", async () =>
        {
            status = BotProcessingStatus.Idle;
            await client.InvokeResetCompleted();
            Received.Enqueue("ResetCompleted");
        });
        client.StatusUpdateRequestReceiver += (_, e) => Reply("StatusUpdateRequest", async () =>
        {
            await client.InvokeStatusUpdateEmitted(new BotStatusUpdate(e, status, PreTask?.JobInstanceId ?? 0));
            Received.Enqueue("StatusUpdateEmitted");
        });
    }

    /// <summary>When false, the bot takes its pre-task and stops there (to be paused or terminated).</summary>
    public bool Working { get; set; } = true;

    private void Reply(PrePostTaskEventArgs preTask, string message, Func<Task> reply)
    {
        PreTask = preTask;
        status = BotProcessingStatus.PreTask;
        Reply(message, reply);
    }

    private void Reply(string message, Func<Task> reply)
    {

        Received.Enqueue(message);
        if (Working || message is "ResetBot" or "StatusUpdateRequest")
        {
            _ = Task.Run(async () =>
            {
                try
                {
                    await reply();
                }
                catch (Exception e)
                {
                    Received.Enqueue($"{message} failed: {e.Message}");
                }
            });
        }
    }
}
