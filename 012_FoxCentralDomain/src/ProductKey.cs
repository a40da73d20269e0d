using System.ComponentModel;

namespace FoxCentral.Domain
{
    /// <summary>
    ///     A lightweight domain entity to represent a product key; just a string pretty much
    /// </summary>
    public class ProductKey
    {
        /// <summary>
        /// Holds only the raw key text; validity and entitlements are in ProductKeyMetadata.
        /// </summary>
        [DisplayName("License key")]
        public string Key { get; set; }
    }
}
