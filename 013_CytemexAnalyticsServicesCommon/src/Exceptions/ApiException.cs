/*
 * Exception for a failed HTTP call that keeps the status code, full response body and headers.
 * Message appends the status and at most the first 512 characters of the body. With a
 * 600-character body, Message shows 512 characters while Response keeps all 600. ToString puts the
 * full body ahead of the base text.
 */
using System;
using System.Collections.Generic;

namespace Cytemex.Analytics.Services.Common.Exceptions
{
    public class ApiException : Exception
    {
        public ApiException(string message, int statusCode, string response, IReadOnlyDictionary<string, IEnumerable<string>> headers, Exception innerException)
            : base(message + "\n\nStatus: " + statusCode + "\nResponse: \n" + response.Substring(0, response.Length >= 512 ? 512 : response.Length), innerException)
        {
            StatusCode = statusCode;
            Response = response;
            Headers = headers;
        }

        public int StatusCode { get; private set; }

        public string Response { get; private set; }

        public IReadOnlyDictionary<string, IEnumerable<string>> Headers { get; private set; }

        public override string ToString()
        {
            return $"HTTP Response: \n\n{Response}\n\n{base.ToString()}";
        }
    }
}
