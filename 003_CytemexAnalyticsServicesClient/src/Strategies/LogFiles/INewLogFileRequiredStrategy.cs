/*
 * Declares one boolean check over log data, for choosing new log files.
 */
using System.Security.Cryptography;

namespace Cytemex.Analytics.Services.Client.Strategies.LogFiles
{
    public interface INewLogFileRequiredStrategy
    {
        bool IsNewLogFileRequired(string logData);
    }
}
