using System.Collections.Generic;
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// The Page view in Activity screen – get response result.
    /// Used for both get all activities (server-side pagination) and get activities to print (only current page).
    /// </summary>
    public class InstanceActivityPageResultDto
    {
        /// <summary>
        /// The paging and sort request values are echoed back so the client can tell which request
        /// this result answers.
        /// </summary>
        [JsonProperty("instanceId")]
        public int InstanceId { get; set; }

        /// <summary>
        /// TotalCount counts all matching activities, not just the ones in Activities, so the
        /// client can work out the page count.
        /// </summary>
        [JsonProperty("totalCount")]
        public int TotalCount { get; set; }

        [JsonProperty("page")]
        public int Page { get; set; }

        [JsonProperty("pageSize")]
        public int PageSize { get; set; }

        [JsonProperty("sortField")]
        public string SortField { get; set; }

        [JsonProperty("sortDirection")]
        public string SortDirection { get; set; }

        /// <summary>
        /// Echoes whether this was the print, current-page-only request.
        /// </summary>
        [JsonProperty("getOnlyCurrentPage")]
        public bool GetOnlyCurrentPage { get; set; }

        /// <summary>
        /// Activities holds at most PageSize items for the page requested.
        /// </summary>
        [JsonProperty("activities")]
        public IList<InstanceActivityDto> Activities { get; set; }
    }
}
