using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace FoxCentral.Domain
{
    /// <summary>
    /// <para>Used to store the additional fields of a Credentials object.</para>
    /// <para>By default, a Credentials object has both a Username field and a Password
    /// field. The CredentialsAdditionalField class allows an 'arbitrary' number of additional fields
    /// to be added to a Credentials object.</para>    
    /// </summary>
    public class CredentialsAdditionalField
    {
        /// <summary>
        /// Database identifier.
        /// </summary>
        [Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int Id { get; set; }

        /// <summary>
        /// Identifier of the Credentials object this additional field belongs to.
        /// </summary>
        [Required]
        public int CredentialId { get; set; }

        /// <summary>
        /// The credential this additional field belongs to.
        /// </summary>
        [ForeignKey("CredentialId")]
        public Credentials Credential { get; set; }

        /// <summary>
        /// The name of the additional field.
        /// </summary>
        [Column(TypeName = "nvarchar(max)")]
        public string Name { get; set; }

        /// <summary>
        /// The value of the additional field.
        /// </summary>
        [Column(TypeName = "nvarchar(max)")]
        public string Value { get; set; }
    }
}
