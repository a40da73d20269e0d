/*
 * Wraps a botflow as a single string, with no dataset attached.
 */
namespace FoxCentral.Web.Models
{
    public class BotflowContentWithoutDataset
    {
        public string Botflow { get; set; }
    }
}
