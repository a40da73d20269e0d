/*
 * Proxy options: address, user name, password, an enabled switch and whether to use default
 * credentials. No check here ties them together.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class ProxySettings
    {
        public Uri ProxyUrl { get; set; }
        public string ProxyUserName { get; set; }
        public string ProxyPassword { get; set; }
        public bool Enabled { get; set; }
        public bool UseDefaultCredentials { get; set; }
    }
}
