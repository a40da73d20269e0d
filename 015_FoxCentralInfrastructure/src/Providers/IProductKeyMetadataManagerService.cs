/*
 * Contract holding a pending-restart flag, read by property and written by setter.
 */
namespace FoxCentral.Infrastructure.Providers;

public interface IProductKeyMetadataManagerService
{
    bool PendingRestart { get; }
    void SetRestartFlag(bool pendingRestart);
}
