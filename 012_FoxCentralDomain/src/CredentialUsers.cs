/*
 * Links one Credentials record to one FoxCentralUser; each ForeignKey attribute names the
 * navigation property its id column keys, and Id is generated by the database.
 */
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace FoxCentral.Domain
{
    public class CredentialUsers
    {
        [Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)]
        public int Id { get; set; }

        [ForeignKey("Credential")]
        public int CredentialId { get; set; }
        public virtual Credentials Credential { get; set; }

        [ForeignKey("User")]
        public int UserId { get; set; }
        public virtual FoxCentralUser User { get; set; }
    }
}
