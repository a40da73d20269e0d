/*
 * Declares an asynchronous upload of one stream under a given file name.
 */
using System.IO;
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IEventDataUploadService
    {
        Task UploadFile(string filename, Stream file);
    }
}
