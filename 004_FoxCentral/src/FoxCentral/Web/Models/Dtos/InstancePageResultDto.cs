using System.Collections.Generic;
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// The Page view in Instance screen – get response result.
    /// Used for both get all instances (server-side pagination) and get instances to print (only current page).
    /// </summary>
    public class InstancePageResultDto
    {
        /// <summary>
        /// TotalCount is the full number of matching instances, while Instances holds only one page
        /// of them.
        /// </summary>
        [JsonProperty("totalCount")]
        public int TotalCount { get; set; }

        [JsonProperty("page")]
        public int Page { get; set; }

        [JsonProperty("pageSize")]
        public int PageSize { get; set; }

        /// <summary>
        /// The sort values are echoed back from the request.
        /// </summary>
        [JsonProperty("sortField")]
        public string SortField { get; set; }

        [JsonProperty("sortDirection")]
        public string SortDirection { get; set; }

        [JsonProperty("getOnlyCurrentPage")]
        public bool GetOnlyCurrentPage { get; set; }

        /// <summary>
        /// Instances holds the rows for the page requested.
        /// </summary>
        [JsonProperty("instances")]
        public IList<InstanceDto> Instances { get; set; }
    }
}
