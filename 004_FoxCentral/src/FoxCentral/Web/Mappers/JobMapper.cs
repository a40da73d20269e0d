/*
 * Converts a job to its DTO with the parallel flag and bot-job id pairs; Bots holds a deferred
 * Select, so it is evaluated each time it is enumerated.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Mappers
{
    public class JobMapper
    {
        public static JobDto MapJobToDto(Job job)
        {
            return new JobDto
            {
                Bots = job.Bots.Select(botJob => new BotJobDto
                {
                    BotId = botJob.BotId,
                    JobId = botJob.JobId
                }),
                ParallelJob = job.ParallelJob
            };
        }
    }
}
