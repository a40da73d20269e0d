/*
 * Holds a user's access request message, linked to its FoxCentralUser through UserId.
 */
namespace FoxCentral.Domain
{
    public class AccessRequest
    {
        public int Id { get; set; }
        public string RequestMessage { get; set; }

        public int UserId { get; set; }
        public FoxCentralUser User { get; set; }
    }
}
