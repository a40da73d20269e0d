/*
 * Carries one instance id, serialized as instanceId, as a run result.
 */
namespace FoxCentral.Web.Models.Dtos
{
    /// <summary>
    /// Run result
    /// </summary>
    public class JobBotflowRunResultDto
    {
        [Newtonsoft.Json.JsonProperty("instanceId")]
        public int InstanceId { get; set; }
    }
}
