/*
 * Licensing API exception with no message that carries an HTTP status code, which the thrower sets
 * through the settable property.
 */
using System.Net;

namespace FoxCentral.Infrastructure.Exceptions
{
    public class LicensingApiHttpException : LicensingApiException
    {
        public HttpStatusCode StatusCode { get; set; }

        public LicensingApiHttpException() : base()
        {
        }
    }
}
