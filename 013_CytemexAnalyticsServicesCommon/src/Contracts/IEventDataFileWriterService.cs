/*
 * Declares a writer that buffers TalonDataEnvelope items, exposes how many are queued and writes
 * them out on an asynchronous Flush.
 */
using System.Threading.Tasks;
using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IEventDataFileWriterService
    {
        int EventQueueSize { get; }

        void BufferDataForWrite(TalonDataEnvelope data);

        Task Flush();
    }
}
