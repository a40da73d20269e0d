/*
 * Counts of files flushed and files remaining after a flush.
 */
namespace Cytemex.Analytics.Services.Common.Models
{
    public class FlushResult
    {
        public int FlushedFileCount { get; set; }
        public int RemainingFileCount { get; set; }
    }
}
