/*
 * Extends the base job instance with its work items, status events and a list of input variables.
 */
using System.Collections.Generic;

namespace FoxCentral.Domain.Dtos
{
    public class JobInstanceParentDto : JobInstanceChildDto
    {
        public IEnumerable<WorkItemDto> WorkItems { get; set; }
        public IEnumerable<JobInstanceEventDto> JobInstanceEvents { get; set; }

        public IList<InputVariable> InputVariables { get; set; }
    }
}
