/*
 * Settings for a connectivity check. The API server is fixed at construction and must be
 * non-empty. Isolation id, client id and proxy settings are optional and can be set afterwards.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class ConnectivityUtilityConfiguration
    {
        public ConnectivityUtilityConfiguration(string apiServer)
        {
            // Null or "" throws ArgumentException here. A whitespace-only server passes this
            // check, though the Required attribute rejects it if the object is validated.
            if (string.IsNullOrEmpty(apiServer))
            {
                throw new ArgumentException("apiServer cannot be blank", nameof(apiServer));
            }

            ApiServer = apiServer;
        }

        [Required(AllowEmptyStrings = false)]
        public string ApiServer { get; }
        public Guid? IsolationId { get; set; }
        public string ClientId { get; set; }

        public ProxySettings ProxySettings { get; set; }
    }
}
