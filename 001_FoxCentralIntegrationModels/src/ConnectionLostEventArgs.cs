/*
 * Carries the exception behind a lost connection; the constructor stores it unchecked, so it may
 * be null.
 */
using System;

namespace FoxCentral.Integration.Models
{
    public class ConnectionLostEventArgs : EventArgs
    {
        public Exception Exception { get; set; }

        public ConnectionLostEventArgs(Exception exception)
        {
            Exception = exception;
        }
    }
}
