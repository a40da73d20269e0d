/*
 * Product details for the RPA product type. The constructor fixes ProductType to
 * WellKnown.ProductType.RPA.NRPA and stores serverName as ClientId, which FarmName also returns.
 * The license token goes through LicenseApiToken, whose setter decodes it from Base64 into
 * ProductLicense.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class RpaProductInformation : ProductInformation
    {
        public RpaProductInformation(string licenseApiToken, string serverName, string regionId)
        {
            ProductType = WellKnown.ProductType.RPA.NRPA;
            // Goes through the setter, so ClientId and RegionId are not yet set if it throws. A
            // null token throws ArgumentNullException, and invalid Base64 throws FormatException.
            LicenseApiToken = licenseApiToken;
            ClientId = serverName;
            RegionId = regionId;
        }

        public string LicenseApiToken
        {
            get => Convert.ToBase64String(ProductLicense);
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException();
                }

                ProductLicense = Convert.FromBase64String(value);
            }
        }

        public string FarmName => ClientId;
    }
}
