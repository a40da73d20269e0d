/*
 * Builds one FoxCentralStateDelta of counter increments and bot lists, then hands it to the state
 * manager service in a single UpdateStateAsync call. Each Add method changes the shared delta and
 * returns the same client, so calls can be chained before the update. Bot additions are checked
 * for a machine name and a user name first. The other Add methods simply add one to their counter.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models;

namespace FoxCentral.Web.StateManagement;

public class StateManagerClient : IStateManagerClient
{
    private readonly IStateManagerService stateTracker;

    /// <summary>
    /// The delta is created once in the constructor, and nothing in this class clears it. A second
    /// UpdateStateAsync call therefore sends everything accumulated so far again.
    /// </summary>
    private FoxCentralStateDelta StateDelta { get; set; }

    public StateManagerClient(IStateManagerService stateTracker)
    {
        this.stateTracker = stateTracker;
        StateDelta = new FoxCentralStateDelta();
    }

    public IStateManagerClient AddBot(Bot bot)
    {
        // Validation runs before the add, so a bot without a machine name or user name is never
        // put into the delta.
        ValidateBotForCounting(bot);
        StateDelta.AddedTotalBots.Add(bot);
        return this;
    }

    public IStateManagerClient AddEnabledBot(Bot bot)
    {
        ValidateBotForCounting(bot);
        StateDelta.AddedEnabledBots.Add(bot);
        return this;
    }

    public IStateManagerClient AddConnectedBot(Bot bot)
    {
        ValidateBotForCounting(bot);
        StateDelta.AddedConnectedBots.Add(bot);
        return this;
    }

    public IStateManagerClient AddConnectedEnabledBot(Bot bot)
    {
        ValidateBotForCounting(bot);
        StateDelta.AddedConnectedEnabledBots.Add(bot);
        return this;
    }

    public IStateManagerClient AddRunningBot(Bot bot)
    {
        ValidateBotForCounting(bot);
        StateDelta.AddedRunningBots.Add(bot);
        return this;
    }

    public IStateManagerClient AddUser()
    {
        // Each call adds exactly one. Calling AddUser three times before UpdateStateAsync sends
        // AddedUsers = 3.
        StateDelta.AddedUsers += 1;
        return this;
    }

    public IStateManagerClient AddAdminUser()
    {
        StateDelta.AddedAdminUsers += 1;
        return this;
    }

    public IStateManagerClient AddJob()
    {
        StateDelta.AddedSavedJobs += 1;
        return this;
    }

    public IStateManagerClient AddActiveJobInstance()
    {
        StateDelta.AddedActiveJobInstances += 1;
        return this;
    }

    public IStateManagerClient AddSchedule()
    {
        StateDelta.AddedSchedules += 1;
        return this;
    }

    public IStateManagerClient AddData()
    {
        StateDelta.AddedDataFiles += 1;
        return this;
    }

    public IStateManagerClient AddProject()
    {
        StateDelta.AddedProjects += 1;
        return this;
    }

    public async Task UpdateStateAsync()
    {
        // The whole delta as built so far is passed to the service. The bot lists and counters are
        // sent together in this one call.
        await stateTracker.UpdateState(StateDelta);
    }

    /// <summary>
    /// Both null and empty strings fail. The machine name is checked first, so a bot missing both
    /// names gets the machine-name message.
    /// </summary>
    private void ValidateBotForCounting(Bot bot)
    {
        if (string.IsNullOrEmpty(bot.MachineName))
        {
            throw new ArgumentNullException("A bot must have an associated machine name to be quantified properly");
        }

        if (string.IsNullOrEmpty(bot.UserName))
        {
            throw new ArgumentNullException("A bot must have an associated user name to be quantified properly");
        }
    }
}
