/*
 * Product details built from raw license bytes. LicenseKey is a Base64 view over ProductLicense:
 * reading encodes the bytes, so {1, 2, 3} becomes "AQID", and writing decodes back into
 * ProductLicense. The farmId argument becomes ClientId. CytemexProduct returns ProductType.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class CytemexProductInformation : ProductInformation
    {
        public CytemexProductInformation(byte[] productLicense, string productType, string farmId, string regionId)
        {
            ProductLicense = productLicense;
            ProductType = productType;
            ClientId = farmId;
            RegionId = regionId;
        }

        public string LicenseKey
        {
            get => Convert.ToBase64String(ProductLicense);
            set
            {
                // Null is rejected here. A string that is not valid Base64 makes
                // Convert.FromBase64String throw FormatException, leaving ProductLicense
                // unchanged.
                if (value == null)
                {
                    throw new ArgumentNullException();
                }

                ProductLicense = Convert.FromBase64String(value);
            }
        }

        public string CytemexProduct => ProductType;
    }
}
