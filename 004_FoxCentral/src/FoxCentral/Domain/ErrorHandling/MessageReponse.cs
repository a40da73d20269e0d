using Newtonsoft.Json;

namespace FoxCentral.Domain.ErrorHandling
{
    /// <summary>
    /// A body that carries a message back to the caller.
    /// </summary>
    public class MessageReponse<T>
    {
        public MessageReponse(T message)
        {
            this.Message = message;
        }

        [JsonProperty("message")]
        public T Message { get; set; }
    }
}
