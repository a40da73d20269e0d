namespace Cytemex.Analytics.Services.Common.Enums
{
	/// <summary>
	/// Types of sas tokens
	/// </summary>
	public enum SasTokenType : int
	{
        /// <summary>
        /// Blob storage sas token type
        /// </summary>
        BlobStorage = 0,

        /// <summary>
        /// Event hub sas token type
        /// </summary>
        EventHub = 1,
        StorageSasToken = BlobStorage,
        EventHubSasToken = EventHub
	}
}
