/*
 * Maps a job instance to its list DTO; the dataset variant takes the work item count and the
 * started flag.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Models.Dtos;

namespace FoxCentral.Web.Mappers;

public interface IJobInstanceToInstanceDtoMapper
{
    InstanceDto Map(JobInstance instance);
    InstanceDto MapDatasetInstance(JobInstance instance, int workItemCount, bool hasBeenStarted);
}
