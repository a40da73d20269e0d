/*
 * Exception carrying a message about a SAS token failure.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class SasTokenException : Exception
    {
        public SasTokenException(string message)
            : base(message)
        {
        }
    }
}
