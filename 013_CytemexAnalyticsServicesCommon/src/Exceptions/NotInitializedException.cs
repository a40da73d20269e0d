/*
 * Exception carrying a message about use before initialization.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class NotInitializedException : Exception
    {
        public NotInitializedException(string message)
            : base(message)
        {
        }
    }
}
