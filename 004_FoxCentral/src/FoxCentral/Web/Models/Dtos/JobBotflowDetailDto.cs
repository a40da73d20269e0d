/*
 * Full detail of a job botflow for JSON output: identity, description, schedules, content id,
 * dataset path, publish and edit info, and the bot ids saved against it. Several flags are bool?,
 * so the JSON can carry null as a third state besides true and false.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Detailed job botflow task of all details - DTO
    /// </summary>
    public class JobBotflowDetailDto
    {
        /// <summary>
        /// The id and name are exposed under the JSON names id and name, not under their property
        /// names.
        /// </summary>
        [JsonProperty("id")]
        public int JobBotflowId { get; set; }

        [JsonProperty("name")]
        public string JobBotflowName { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        /// <summary>
        /// Has schedule?
        /// </summary>
        [JsonProperty("hasSchedule")]
        public bool HasSchedule { get; set; }
        /// <summary>
        /// This setter is internal, so only code in the same assembly can assign the schedules.
        /// </summary>
        [JsonProperty("schedules")]
        public IEnumerable<ScheduleDto> Schedules { get; internal set; }
        [JsonProperty("botflowContentId")]
        public int BotflowContentId { get; set; }

        /// <summary>
        /// BLOB or Local file path
        /// </summary>
        [JsonProperty("datasetFilePath")]
        public string DatasetFilePath { get; set; }

        /// <summary>
        /// Has file?
        /// </summary>
        [JsonProperty("hasFile")]
        public bool HasFile { get; set; }

        [JsonProperty("isPublished")]
        public bool IsPublished { get; set; }

        [JsonProperty("lastEdited")]
        public DateTimeOffset LastEdited { get; set; }

        [JsonProperty("editedBy")]
        public string EditedBy { get; set; }

        /// <summary>
        /// HasSteps and RequiresDataset are nullable here, while JobBotflowDto declares them as
        /// plain bools.
        /// </summary>
        [JsonProperty("hasSteps")]
        public bool? HasSteps { get; set; }

        [JsonProperty("hasInputVariables")]
        public bool? HasInputVariables { get; set; }

        /// <summary>
        /// Saved selected bot Ids against the job botflow.
        /// </summary>
        [JsonProperty("botIds")]
        public IEnumerable<int> BotIds { get; set; }

        [JsonProperty("requiresDataset")]
        public bool? RequiresDataset { get; set; }

        /// <summary>
        /// This setter is also internal, so code outside this assembly can read the value but
        /// cannot assign it.
        /// </summary>
        [JsonProperty("allowManualStart")]
        public bool AllowManualStart { get; internal set; }

        [JsonProperty("allowMultipleBotflowInstances")]
        public bool? AllowMultipleBotflowInstances { get; set; }
    }
}
