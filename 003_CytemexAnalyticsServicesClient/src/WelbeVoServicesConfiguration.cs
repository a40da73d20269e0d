/*
 * Client settings built from an API server address, with defaults of 10 for the event buffer, 5
 * seconds for the write delay and 1 MB for log files. The Range attributes declare the accepted
 * bounds, and MapSettings copies these values into the client configuration.
 */
using Cytemex.Analytics.Services.Common.Models;
using System.ComponentModel.DataAnnotations;

namespace Cytemex.Analytics.Services.Client
{
    public class WelbeVoServicesConfiguration
    {
        public WelbeVoServicesConfiguration(string apiServer)
        {
            ApiServer = apiServer;
        }

        public string ApiServer { get; set; }

        [Range(0, int.MaxValue, ErrorMessage = "EventBufferSize must be greater than or equal to 0.")]
        public int EventBufferSize { get; set; } = 10;

        [Range(5, int.MaxValue, ErrorMessage = "DelayWriteIntervalInSeconds must be greater than or equal to 5")]
        public int DelayWriteIntervalInSeconds { get; set; } = 5;

        /// <summary>
        /// Default 1 sits at the lower bound, and values from 1 to 5 inclusive satisfy the
        /// attribute.
        /// </summary>
        [Range(1, 5, ErrorMessage = "LogFileSizeInMB must be between 1 and 5")]
        public int LogFileSizeInMB { get; set; } = 1;

        public ProxySettings ProxySettings { get; set; }
    }
}
