namespace FoxCentral.Integration.Models
{
    /// <summary>
    /// Connected is zero, so a default value reads as Connected.
    /// </summary>
    public enum ConnectionState
    {
        Connected = 0,
        Disconnected = 1,
        AttemptingReconnect = 2,
        // No client to report a state: none was made or it was released.
        Closed = 3
    }
}
