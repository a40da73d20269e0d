/*
 * Pairs an isolation Guid with a client id string; both are plain settable values with no
 * validation.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class ClientSettings
    {
        public Guid IsolationId { get; set; }
        public string ClientId { get; set; }
    }
}
