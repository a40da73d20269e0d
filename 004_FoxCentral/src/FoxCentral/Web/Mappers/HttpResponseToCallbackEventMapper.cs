/*
 * Records an HTTP response as a callback event: its reason phrase, the status code's enum name
 * (for example "NotFound" for 404) and whether the code lies in the 2xx range.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;

namespace FoxCentral.Web.Mappers
{
    public class HttpResponseToCallbackEventMapper : IMapper<HttpResponseMessage, NwcCallbackEvent>
    {
        public NwcCallbackEvent Map(HttpResponseMessage inputDto)
        {
            return new NwcCallbackEvent
            {
                ResponseReasonMessage = inputDto.ReasonPhrase,
                ResponseStatusCode = inputDto.StatusCode.ToString(),
                WasSuccessful = inputDto.IsSuccessStatusCode
            };
        }
    }
}
