/*
 * Declares async instance queries: all instances or one page of them for a user, a single instance
 * or its detail by id, and instance data returned as content paired with a file name.
 */
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Services
{
    public interface IInstanceService
    {
        Task<IList<InstanceDto>> GetInstances(string username);

        Task<InstancePageResultDto> GetPagesOfInstances(string username, InstancePageDto instancePageDto);

        Task<InstanceDto> GetInstance(int instanceId, bool hasDataset);

        Task<InstanceDetailDto> GetInstanceDetail(int instanceId, bool hasDataset);

        Task<(string Content, string FileName)> GetInstanceData(int instanceId, bool isInput);
    }
}
