/*
 * Maps a job instance to its detail DTO; the dataset variant also takes the work item count and
 * the started flag.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers;

public interface IJobInstanceToInstanceDetailDtoMapper
{
    InstanceDetailDto Map(JobInstance instance);
    InstanceDetailDto MapDatasetInstance(JobInstance instance, int workItemCount, bool hasBeenStarted);
}
