/*
 * Maps a job to its view model, turning the id into a string and copying the parallel flag into
 * both ParallelJob and Parallel, which therefore always match.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Mappers
{
    public class JobToJobViewModelMapper : IMapper<Job, JobViewModel>
    {
        public JobViewModel Map(Job inputDto)
        {
            return new JobViewModel
            {
                Id = inputDto.Id.ToString(),
                Name = inputDto.Name,
                ParallelJob = inputDto.ParallelJob,
                Parallel = inputDto.ParallelJob,
            };
        }
    }
}
