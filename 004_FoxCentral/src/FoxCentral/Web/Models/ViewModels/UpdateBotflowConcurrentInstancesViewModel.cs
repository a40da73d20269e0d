/*
 * Request to turn concurrent instances on or off for one botflow.
 */
namespace FoxCentral.Web.Models.ViewModels
{
    public class UpdateBotflowConcurrentInstancesViewModel
    {
        public int BotflowId { get; set; }

        public bool AllowConcurrentInstances { get; set; }
    }
}
