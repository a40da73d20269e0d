/*
 * Declares one async method that turns a page request into a page result.
 */
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Services
{
    public interface IInstanceActivityService
    {
        Task<InstanceActivityPageResultDto> GetInstanceActivities(InstanceActivityPageDto pageDto);
    }
}
