/*
 * Abstract base for product details; only derived classes can set the members. The Required
 * attributes take effect only under DataAnnotations validation. Then ProductLicense must be
 * non-null, and the three strings must be non-null and not empty or whitespace.
 */
using System.ComponentModel.DataAnnotations;

namespace Cytemex.Analytics.Services.Common.Models
{
    public abstract class ProductInformation
    {
        [Required]
        public byte[] ProductLicense { get; protected set; }

        [Required(AllowEmptyStrings = false)]
        public string ProductType { get; protected set; }

        [Required(AllowEmptyStrings = false)]
        public string ClientId { get; protected set; }

        [Required(AllowEmptyStrings = false)]
        public string RegionId { get; protected set; }
    }
}
