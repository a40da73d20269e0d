/*
 * Declares compressing a string to bytes asynchronously and decompressing bytes back to a string
 * synchronously.
 */
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface ICompressionService
    {
        Task<byte[]> Compress(string stringToCompress);
        string Decompress(byte[] bytes);
    }
}
