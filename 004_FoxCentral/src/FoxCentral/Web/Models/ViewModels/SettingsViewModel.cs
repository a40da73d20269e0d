/*
 * Three settings: the AllowDesignerAccessToRPAC flag, a maximum botflow version count, and whether
 * that maximum is enforced.
 */
namespace FoxCentral.Web.Models.ViewModels
{
    public class SettingsViewModel
    {
        public bool AllowDesignerAccessToRPAC { get; set; }
        public int MaxBotflowVersions { get; set; }
        public bool EnforceMaxBotflowVersions { get; set; }
    }
}
