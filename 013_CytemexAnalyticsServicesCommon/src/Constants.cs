/*
 * Groups the constant values used for storage keys, API paths, service hosts and ports, schema
 * tags, file extensions and query parameter names.
 */
namespace Cytemex.Analytics.Services.Common
{
    public static class Constants
    {
        public static class StorageKeys
        {
            /// <summary>
            /// Values built with nameof equal the identifier, so renaming one of these constants
            /// changes the stored key. KeyName and ApiServer store "SigningKey" and "IssuingServer"
            /// instead.
            /// </summary>
            public const string IsolationId = nameof(IsolationId);
            public const string Region = nameof(Region);
            public const string PublicKey = nameof(PublicKey);
            public const string KeyName = "SigningKey";
            public const string NebulaAccessToken = nameof(NebulaAccessToken);
            public const string ApiServer = "IssuingServer";

            /// <summary>
            /// Holds all six keys above. A new key is skipped by anything that walks this array
            /// unless it is listed here too.
            /// </summary>
            public static readonly string[] AllKeyNames =
            {
                IsolationId,
                Region,
                PublicKey,
                KeyName,
                NebulaAccessToken,
                ApiServer,
            };
        }

        public class EndPoints
        {
            /// <summary>
            /// Doubled braces in an interpolated string emit a literal {0} for string.Format.
            /// Formatting SasTokenEndpoint with an isolation Guid gives
            /// /api/Isolation/&lt;guid&gt;/SasToken.
            /// </summary>
            public static string SasTokenEndpoint => $"/api/Isolation/{{0}}/SasToken";
            public static string IsolationEndpoint => $"/api/Isolation";
            public static string IsolationNebulaAccessTokenEndpoint => $"/api/Isolation/{{0}}/accessToken";
            public static string NasApiUri => $"/api/ping";
            public static string BlobStorageUri => $"https://azure.blob.core.windows.net";
            public static int BlobStoragePort => 443;
            public static string EventHubUri => "https://microsoft.servicebus.windows.net";
            public static int EventHubPort => 443;
        }

        public static class Schemas
        {
            public static class Nebula
            {
                public static string Version1 { get; } = "NV1";
            }
        }

        public static class NasStrings
        {
            /// <summary>
            /// Includes the leading dot, so it is appended directly: "events" becomes "events.nas".
            /// </summary>
            public const string NasFileExtension = ".nas";
        }

        public static class QueryParams
        {
            public const string IsolationId = "isolationId";
            public const string Signature = "sig";
            public const string ContentType = "application/json";
            public const string RequestId = "requestId";
            public const string ClientId = "clientId";
            public const string ExpiryTime = "se";
        }
    }
}
