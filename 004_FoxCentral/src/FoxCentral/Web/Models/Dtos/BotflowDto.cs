/*
 * Pairs botflow JSON content, held as one string, with a project id.
 */
namespace FoxCentral.Web.Models.Dtos
{
    public class BotflowDto
    {
        public string BotflowJsonContent { get; set; }
        public int ProjectId { get; set; }
    }
}
