/*
 * Exception for a conflicting concurrent update; message and inner exception are optional and
 * default to null.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class ConcurrentUpdateException : Exception
    {
        public ConcurrentUpdateException(string message = null, Exception ex = null)
            : base(message, ex)
        {
        }
    }
}
