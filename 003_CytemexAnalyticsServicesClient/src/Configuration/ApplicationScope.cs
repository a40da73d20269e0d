/*
 * Holds two constants that other code can read as defaults: the data protection scope, set to the
 * current user, and the local application data folder.
 */
using System;
using System.Security.Cryptography;

namespace Cytemex.Analytics.Services.Client.Configuration
{
    public class ApplicationScope
    {
        public const DataProtectionScope DefaultApplicationScope = DataProtectionScope.CurrentUser;

        public const Environment.SpecialFolder DefaultApplicationDataLocation = Environment.SpecialFolder.LocalApplicationData;
    }
}
