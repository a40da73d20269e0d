/*
 * Plain record of one botflow version with no JSON key mapping: ids, author, creation time,
 * version number and comment, a current-version flag, and deletion state, with DeletedOn and
 * BasedOnVersionId nullable.
 */
using System;

namespace FoxCentral.Web.Models.ViewModels
{
    public class BotflowVersionViewModel
    {
        public int Id { get; set; }

        public int ProjectId { get; set; }

        public int FileId { get; set; }

        public int ContentId { get; set; }

        public string CreatedBy { get; set; }

        public DateTime CreatedDate { get; set; }

        public bool IsCurrentVersion { get; set; }

        public string VersionComment { get; set; }

        public bool IsDeleted { get; set; }

        public DateTime? DeletedOn { get; set; }

        public int VersionNumber { get; set; }

        public int? BasedOnVersionId { get; set; }
    }
}
