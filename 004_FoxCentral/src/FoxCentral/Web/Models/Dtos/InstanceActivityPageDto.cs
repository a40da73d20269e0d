using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// The Page view in Activity screen – get request parameters.
    /// Used for both get all activities (server-side pagination) and get activities to print (only current page).
    /// </summary>
    public class InstanceActivityPageDto
    {
        /// <summary>
        /// This identifies the instance whose activities are paged.
        /// </summary>
        [JsonProperty("instanceId")]
        public int InstanceId { get; set; }

        /// <summary>
        /// Page and PageSize are not range-checked here, so zero or negative values reach the query
        /// code.
        /// </summary>
        [JsonProperty("page")]
        public int Page { get; set; }

        [JsonProperty("pageSize")]
        public int PageSize { get; set; }

        /// <summary>
        /// Sort field and direction are free strings; the consumer has to map them to known
        /// columns.
        /// </summary>
        [JsonProperty("sortField")]
        public string SortField { get; set; }

        [JsonProperty("sortDirection")]
        public string SortDirection { get; set; }

        /// <summary>
        /// When true, only the current page is returned, for printing, while the server-side paging
        /// still applies.
        /// </summary>
        [JsonProperty("getOnlyCurrentPage")]
        public bool GetOnlyCurrentPage { get; set; }
    }
}
