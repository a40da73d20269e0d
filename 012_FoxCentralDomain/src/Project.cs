/*
 * Describes a botflow project. It links to its file through FileId and File and to its jobs, and
 * optionally to a user, since UserId is nullable. IsPublished and IsDeleted are plain flags, and
 * LastPublished stays null until it is set.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations.Schema;

namespace FoxCentral.Domain
{
    public class Project
    {
        public int Id { get; set; }

        [DisplayName("Botflow file id")]
        public int FileId { get; set; }

        public File File { get; set; }

        public List<Job> Jobs { get; set; }

        [DisplayName("Is published")]
        public bool IsPublished { get; set; }

        public bool IsDeleted { get; set; }

        public string BotflowSignature { get; set; }

        public FoxCentralUser User { get; set; }

        public int? UserId { get; set; }

        public DateTimeOffset? LastPublished { get; set; }

        public bool AllowMultipleBotflowInstances { get; set; }
    }
}
