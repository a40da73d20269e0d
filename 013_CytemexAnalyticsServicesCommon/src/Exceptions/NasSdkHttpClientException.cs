/*
 * Exception for a failed API client call. StatusCode is set after construction and stays 0 if
 * never set.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class NasSdkHttpClientException : Exception
    {
        public NasSdkHttpClientException(string message)
            : base(message)
        {
        }

        public int StatusCode { get; set; }
    }
}
