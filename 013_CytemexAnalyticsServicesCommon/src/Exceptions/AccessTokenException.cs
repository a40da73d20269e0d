/*
 * Exception for access token failures; message and inner exception are optional and default to
 * null.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class AccessTokenException : Exception
    {
        public AccessTokenException(string message = null, Exception ex = null)
            : base(message, ex)
        {
        }
    }
}
