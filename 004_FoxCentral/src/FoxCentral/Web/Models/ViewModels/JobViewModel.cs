/*
 * Create-and-edit form model for a job, holding its name, botflow file, optional data set and
 * assigned bot ids. Validate adds an error for a blank name, for a botflow id of -1 and for an
 * empty bot list, each reported independently.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;
using System.Linq;

using FoxCentral.Web.DataServices.Entities.Jobs;

using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class JobViewModel : IJobViewModel, IJobEditViewModel, IValidatableObject
    {
        private string name;

        [JsonProperty("id")]
        public string Id { get; set; }

        [JsonProperty("name")]
        [DisplayName("Name")]
        [Required]
        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                // Trimming on set means the getter never returns surrounding spaces; null stays
                // null, and an all-whitespace name becomes an empty string.
                name = value?.Trim();
            }
        }

        [JsonProperty("parallelJob")]
        public bool ParallelJob { get; set; }

        [DisplayName("Data set")]
        public int? DataSetId { get; set; }

        public bool Parallel { get; set; }

        [DisplayName("Botflow")]
        public int BotFlowFileId { get; set; }

        public int JobId { get; set; }

        [DisplayName("Assigned bot IDs")]
        public IList<string> AssignedBots { get; set; } = new List<string>();

        public IEnumerable<ValidationResult> Validate(ValidationContext validationContext)
        {
            if (string.IsNullOrWhiteSpace(Name))
            {
                yield return new ValidationResult("Job name is required.", new[] { nameof(Name) });
            }
            if (BotFlowFileId == -1)
            {
                yield return new ValidationResult("Botflow file is required.", new[] { nameof(BotFlowFileId) });
            }
            // The list starts empty, so this fails until at least one id is added; a null list
            // would throw here.
            if (!AssignedBots.Any())
            {
                yield return new ValidationResult("Job must have at least one assigned bot.", new[] { nameof(AssignedBots) });
            }
        }
    }
}
