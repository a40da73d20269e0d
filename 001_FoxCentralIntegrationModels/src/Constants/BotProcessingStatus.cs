namespace FoxCentral.Integration.Models.Constants {
    /// <summary>
    /// Idle is zero, so a default status reads as Idle.
    /// </summary>
    public enum BotProcessingStatus {
        Idle = 0,
        Working,
        PreTask,
        PostTask,
        Paused,
        Error
    }
}
