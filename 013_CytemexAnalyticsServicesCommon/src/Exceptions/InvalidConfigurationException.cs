/*
 * Exception carrying a message about bad configuration; TlsSecurityException derives from it.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class InvalidConfigurationException : Exception
    {
        public InvalidConfigurationException(string message)
            : base(message)
        {
        }
    }
}
