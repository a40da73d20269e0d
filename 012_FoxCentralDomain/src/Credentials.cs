using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace FoxCentral.Domain
{
    public class Credentials
    {
        /// <summary>
        /// Database identifier.
        /// </summary>
        [Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int Id { get; set; }

        /// <summary>
        /// Name assigned to the credentials object.
        /// </summary>
        [Required]
        [Column(TypeName = "nvarchar(max)")]
        public string Name { get; set; }

        /// <summary>
        /// Description assigned to the credentials object.
        /// </summary>
        [Column(TypeName = "nvarchar(max)")]
        public string Description { get; set; }

        /// <summary>
        /// Username value to be stored in the credentials object.
        /// </summary>
        [Required]
        [Column(TypeName = "nvarchar(max)")]
        public string Username { get; set; }

        /// <summary>
        /// Password value to be stored in the credentials object.
        /// </summary>        
        [Required]
        [Column(TypeName = "nvarchar(max)")]
        public string Password { get; set; }

        /// <summary>
        /// Defaults to the time the object is built, in UTC.
        /// </summary>
        [Required]
        public DateTimeOffset CreatedDate { get; set; } = DateTimeOffset.UtcNow;

        [Required]
        [Column(TypeName = "nvarchar(max)")]
        public string CreatedBy { get; set; }

        [Column(TypeName = "nvarchar(max)")]
        public string EditedBy { get; set; }

        /// <summary>
        /// Time that the credentials were last edited.
        /// </summary>
        public DateTimeOffset? LastEditedDate { get; set; }

        /// <summary>
        /// Whether any designer will be allowed to view and use the credentials.
        /// </summary>
        public bool AllDesignersAllowed { get; set; }

        /// <summary>
        /// Collection of additional fields as set by the credentials.
        /// </summary>
        public ICollection<CredentialsAdditionalField> AdditionalFields { get; set; }
    }
}
