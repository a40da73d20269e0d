/*
 * Wraps an event payload and an attachment as two strings and writes them as compact JSON. Both
 * are strings, so JSON text placed in them comes out as escaped string values rather than nested
 * objects. A null Attachment is written as null. The private settings field is not serialized.
 */
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class TalonDataEnvelope
    {
        public string Payload { get; set; }
        public string Attachment { get; set; }

        private readonly JsonSerializerSettings jsonSerializerSettings = new JsonSerializerSettings
        {
            Formatting = Formatting.None,
            DateFormatHandling = DateFormatHandling.IsoDateFormat,
        };

        public string ToJson()
        {
            return JsonConvert.SerializeObject(this, jsonSerializerSettings);
        }
    }
}
