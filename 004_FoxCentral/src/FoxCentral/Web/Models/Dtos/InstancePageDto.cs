using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// The Page view in Instance screen – get request parameters.
    /// Used for both get all instances (server-side pagination) and get instances to print (only current page).
    /// </summary>
    public class InstancePageDto
    {
        /// <summary>
        /// Page and PageSize are not validated here, so zero or negative values must be handled by
        /// the consumer.
        /// </summary>
        [JsonProperty("page")]
        public int Page { get; set; }

        [JsonProperty("pageSize")]
        public int PageSize { get; set; }

        /// <summary>
        /// Sort field and direction are free strings and need mapping to known columns before any
        /// query uses them.
        /// </summary>
        [JsonProperty("sortField")]
        public string SortField { get; set; }

        [JsonProperty("sortDirection")]
        public string SortDirection { get; set; }

        /// <summary>
        /// True returns only the current page, for printing.
        /// </summary>
        [JsonProperty("getOnlyCurrentPage")]
        public bool GetOnlyCurrentPage { get; set; }
    }
}
