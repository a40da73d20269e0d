/*
 * Immutable public and private key pair. JsonConstructor tells Json.NET to build it through the
 * constructor, since the properties have no setters. The constructor's parameter names match the
 * publicKey and privateKey JSON fields.
 */
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class NASKey
    {
        [JsonConstructor]
        public NASKey(string publicKey, string privateKey)
        {
            PublicKey = publicKey;
            PrivateKey = privateKey;
        }

        [JsonProperty("publicKey")]
        public string PublicKey { get; }

        [JsonProperty("privateKey")]
        public string PrivateKey { get; }
    }
}
