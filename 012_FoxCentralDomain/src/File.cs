/*
 * Describes a stored file with its type, an optional content record and the projects that use it.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace FoxCentral.Domain
{
    public class File
    {
        public int Id { get; set; }

        [DisplayName("File name")]
        public string FileName { get; set; }

        // the byte array for the RPA Package (.foxzip file)
        public FileContent Content { get; set; }
        public int? ContentId { get; set; }

        [DisplayName("File type")]
        public FileType FileType { get; set; }

        /// <summary>
        /// Starts as an empty list, so a newly built File has a Projects list rather than null.
        /// </summary>
        public IList<Project> Projects { get; set; } = new List<Project>();
    }
}
