/*
 * Holds application-wide settings with defaults set by initializers: designer access is allowed,
 * MaxBotflowVersions is 50, and the other flags are off.
 */
namespace FoxCentral.Domain
{
    using System.ComponentModel.DataAnnotations;
    using System.ComponentModel.DataAnnotations.Schema;

    public class Settings
    {
        /// <summary>
        /// The database does not generate this key, so the initializer's value of 1 is the key of
        /// every new instance.
        /// </summary>
        [Key]
        [DatabaseGenerated(DatabaseGeneratedOption.None)]
        public int Id { get; set; } = 1;

        [Required]
        public bool AllowDesignerAccessToRPAC { get; set; } = true;
        [Required]
        public bool WasFreshInstall { get; set; }
        [Required]
        public bool HasUpdatedDesignerAccessFlag { get; set; }

        [Required]
        public int MaxBotflowVersions { get; set; } = 50;

        [Required]
        public bool EnforceMaxBotflowVersions { get; set; }

        [Required]
        public bool ShowRunMultipleBotflowInstancesCheckbox { get; set; }
    }
}
