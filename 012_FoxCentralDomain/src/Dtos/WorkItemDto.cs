/*
 * A work item within a job instance: its work events, the parent instance, and an optional dataset
 * row id that is null when there is none.
 */
using System.Collections.Generic;

namespace FoxCentral.Domain.Dtos
{
    public class WorkItemDto
    {
        public IEnumerable<WorkEventDto> WorkEvents { get; set; }

        public int Id { get; set; }
        public int JobInstanceId { get; set; }

        public JobInstanceChildDto JobInstance { get; set; }

        public int? DatasetRowId { get; set; }
    }
}
