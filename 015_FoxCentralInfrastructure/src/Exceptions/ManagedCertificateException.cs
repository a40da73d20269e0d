/*
 * Exception that only forwards a caller-supplied message to Exception.
 */
using System;

namespace FoxCentral.Infrastructure.Exceptions
{
    public class ManagedCertificateException : Exception
    {
        public ManagedCertificateException(string message) : base(message)
        {
        }
    }
}
