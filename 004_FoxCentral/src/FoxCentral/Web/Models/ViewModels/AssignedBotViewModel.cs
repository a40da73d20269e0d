/*
 * View data for an assigned bot: user and machine names, enabled and reset-required flags, and its
 * BotMachines.BotType.
 */
using FoxCentral.Web.Constants;

namespace FoxCentral.Web.Models.ViewModels
{
    public class AssignedBotViewModel
    {
        public string UserName { get; set; }
        public string MachineName { get; set; }
        public bool Enabled { get; set; }
        public bool ResetRequired { get; set; }

        public BotMachines.BotType BotType { get; set; }
    }
}
