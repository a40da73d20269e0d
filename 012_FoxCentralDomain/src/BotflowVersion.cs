/*
 * Records one numbered version of a project's content, with its creator, an optional comment, an
 * IsDeleted flag with a nullable DeletedOn, and an optional parent version.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace FoxCentral.Domain
{
    public class BotflowVersion
    {
        [DatabaseGenerated(DatabaseGeneratedOption.Identity), Key]
        public int Id { get; set; }
        /// <summary>
        /// The attribute names the Project navigation below, so ProjectId serves as its key.
        /// </summary>
        [ForeignKey("Project")]
        public int ProjectId { get; set; }
        public virtual Project Project { get; set; }
        [Required]
        public int ContentId { get; set; }

        // User provided comment for this version.
        [MaxLength(500)]
        public string VersionComment { get; set; }
        [Required, MaxLength(256)]
        public string CreatedBy { get; set; }
        [Required]
        public DateTime CreatedDate { get; set; }
        [Required]
        public bool IsDeleted { get; set; }
        public DateTime? DeletedOn { get; set; }
        [Required]
        public int VersionNumber { get; set; }
        //referential tree data
        public int? BasedOnVersionId { get; set; }
        [ForeignKey("BasedOnVersionId")]
        public virtual BotflowVersion BasedOnVersion { get; set; }
    }
}
