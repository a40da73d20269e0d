/*
 * Exception with a message-only constructor and a message-plus-inner constructor, which keeps the
 * underlying cause available through InnerException.
 */
using System;

namespace FoxCentral.Infrastructure.Exceptions
{
    public class ComputerDomainResolutionException : Exception
    {
        public ComputerDomainResolutionException(string message) : base(message)
        {
        }

        public ComputerDomainResolutionException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
