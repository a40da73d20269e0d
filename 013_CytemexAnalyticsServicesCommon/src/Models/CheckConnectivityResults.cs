/*
 * Holds one reachability flag each for the API, blob storage and event hub. ToString renders them
 * in that order, for example "API: True, BlobStorage: False, EventHub: True".
 */
namespace Cytemex.Analytics.Services.Common.Models
{
    public class CheckConnectivityResults
    {
        public bool NasApiConnected { get; set; }
        public bool BlobStorageConnected { get; set; }
        public bool EventHubConnected { get; set; }

        public override string ToString()
        {
            return $"API: {NasApiConnected}, BlobStorage: {BlobStorageConnected}, EventHub: {EventHubConnected}";
        }
    }
}
