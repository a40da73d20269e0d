/*
 * Holds a success flag and a message, both set by the constructor and still writable afterwards.
 */
namespace FoxCentral.Infrastructure.Models
{
    public class ServiceStartResultDto
    {
        public bool Success { get; set; }
        public string Message { get; set; }

        public ServiceStartResultDto(bool success, string message)
        {
            Success = success;
            Message = message;
        }
    }
}
