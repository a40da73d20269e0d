/*
 * Exception carrying only a message, reporting a failed flush.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class FlushException : Exception
    {
        public FlushException(string message)
            : base(message)
        {
        }
    }
}
