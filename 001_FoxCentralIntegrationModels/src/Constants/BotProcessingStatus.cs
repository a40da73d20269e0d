/*
 * Bot status values: several names map onto six base states, and further distinct states follow
 * them.
 */
namespace FoxCentral.Integration.Models.Constants {
    public enum BotProcessingStatus {
        Idle = 0,
        Working,
        PreTask,
        PostTask,
        Paused,
        Error,
        // Other names the bot and RPA Central use for the states above.
        Available = Idle,
        Ready = Idle,
        NotValid = Idle,
        Busy = Working,
        Active = Working,
        WorkItemStarted = Working,
        RunningBotflow = Working,
        PreTaskStarted = PreTask,
        PostTaskStarted = PostTask,
        Inactive = Paused,
        /// <summary>
        /// Set explicitly because after Inactive (4) the next implicit value would be 5, which is
        /// Error; Stopped is 6, Finished 7, and so on up to RunningStartupCommands at 11.
        /// </summary>
        Stopped = Error + 1,
        Finished,
        PreTaskCompleted,
        RunningBotflowCancelled,
        RunningInitMessages,
        RunningStartupCommands
    }
}
