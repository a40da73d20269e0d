/*
 * Exception carrying a message about event data that failed validation; TalonData.ToJson throws
 * it.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class InvalidEventDataException : Exception
    {
        public InvalidEventDataException(string message)
            : base(message)
        {
        }
    }
}
