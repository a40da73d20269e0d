/*
 * Describes the bot links assigned to a job, their machine names, and whether the job runs in
 * parallel.
 */
using System.Collections.Generic;

namespace FoxCentral.Domain.Dtos
{
    public class JobDto
    {
        public IEnumerable<BotJobDto> Bots { get; set; }

        public IEnumerable<string> BotMachineNames { get; set; }

        public bool ParallelJob { get; set; }
    }
}
