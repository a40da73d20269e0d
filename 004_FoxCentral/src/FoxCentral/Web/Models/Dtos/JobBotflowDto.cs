/*
 * List-level summary of a job botflow for JSON output. It has name and description, schedule and
 * publish flags, edit info, content id, dataset path, and the version number and comment of its
 * botflow. Its flags are plain bools, so they serialize as false when unset.
 */
using System;
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class JobBotflowDto
    {
        [JsonProperty("id")]
        public int JobBotflowId { get; set; }

        [JsonProperty("name")]
        public string JobBotflowName { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        [JsonProperty("hasSchedule")]
        public bool HasSchedule { get; set; }

        [JsonProperty("isPublished")]
        public bool IsPublished { get; set; }

        [JsonProperty("lastEdited")]
        public DateTimeOffset LastEdited { get; set; }

        [JsonProperty("editedBy")]
        public string EditedBy { get; set; }

        /// <summary>
        /// This setter is internal, so only code in the same assembly can assign it.
        /// </summary>
        [JsonProperty("allowManualStart")]
        public bool AllowManualStart { get; internal set; }

        [JsonProperty("hasSteps")]
        public bool HasSteps { get; set; }

        [JsonProperty("botflowContentId")]
        public int BotflowContentId { get; set; }

        [JsonProperty("datasetFilePath")]
        public string DatasetFilePath { get; set; }

        [JsonProperty("requiresDataset")]
        public bool RequiresDataset { get; set; }

        [JsonProperty("botflowVersionNumber")]
        public int BotflowVersionNumber { get; set; }

        [JsonProperty("botflowVersionComment")]
        public string BotflowVersionComment { get; set; }
    }
}
