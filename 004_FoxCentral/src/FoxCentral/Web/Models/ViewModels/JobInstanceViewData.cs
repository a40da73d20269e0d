/*
 * Error count and status text for one job instance.
 */
namespace FoxCentral.Web.Models.ViewModels
{
    public class JobInstanceViewData
    {
        public int Errors { get; set; }

        public string Status { get; set; }
    }
}
