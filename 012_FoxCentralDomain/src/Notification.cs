/*
 * Stores a typed notification with a required description and an acknowledged flag, which is false
 * on a new instance.
 */
namespace FoxCentral.Domain
{
    using System.ComponentModel.DataAnnotations;

    public class Notification
    {
        [Key]
        public int Id { get; set; }

        [Required]
        public NotificationType NotificationType { get; set; }

        [Required]
        public string Description { get; set; }

        public bool IsAcknowledged { get; set; }
    }
}
