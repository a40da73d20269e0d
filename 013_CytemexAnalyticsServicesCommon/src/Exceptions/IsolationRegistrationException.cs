/*
 * Exception for isolation registration failures; takes a message and an optional inner exception.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class IsolationRegistrationException : Exception
    {
        public IsolationRegistrationException(string message, Exception ex = null)
            : base(message, ex)
        {
        }
    }
}
