/*
 * Exception for a failed isolation request. StatusCode is set separately after construction and
 * stays 0 if never set.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class IsolationRequestException : Exception
    {
        public IsolationRequestException(string message)
            : base(message)
        {
        }

        public int StatusCode { get; set; }
    }
}
