/*
 * Base job instance data (id, owning job and its id, creation time and a deleted flag), which
 * other DTOs here extend.
 */
using System;

namespace FoxCentral.Domain.Dtos
{
    public class JobInstanceChildDto
    {
        public int Id { get; set; }

        public JobDto Job { get; set; }

        public DateTimeOffset CreatedTimestamp { get; set; }

        public int JobId { get; set; }

        public bool IsDeleted { get; set; }
    }
}
