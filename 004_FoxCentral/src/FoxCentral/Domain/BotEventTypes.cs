namespace FoxCentral.Domain
{
    /// <summary>
    /// The bot events that mark a bot's pre-task, task and post-task activity.
    /// </summary>
    public static class BotEventTypes
    {
        public const BotEventType BotPreTask = BotEventType.PreTaskStarted;
        public const BotEventType TaskScriptStarted = BotEventType.PreTaskCompleted;
        public const BotEventType TaskScriptFinished = BotEventType.PostTaskStarted;
        public const BotEventType BotPostTask = BotEventType.PostTaskStarted;
        public const BotEventType BotFinishedTask = BotEventType.PostTaskCompleted;
        public const BotEventType BotFailedTask = BotEventType.Error;
        public const BotEventType BotDisconnected = BotEventType.Stopped;
    }
}
