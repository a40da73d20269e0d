/*
 * Product information handed to the library at initialization, built from the license key, server
 * name and region.
 */
using System;
using Cytemex.Analytics.Services.Common.Models;

namespace FoxCentral.Web.Analytics
{
    /// <inheritdoc />
    public class RpaProductInformation : ProductInformation
    {
        public RpaProductInformation(string licenseApiToken, string serverName, string regionId)
        {
            this.ProductType = "NRPA";
            this.LicenseApiToken = licenseApiToken;
            this.ClientId = serverName;
            this.RegionId = regionId;
        }

        /// <summary>
        /// Gets or sets the api token associated with the current product license.
        /// </summary>
        public string LicenseApiToken
        {
            // The token is kept only as the decoded ProductLicense bytes, and reading re-encodes
            // them. Setting a string that is not valid Base64 throws FormatException.
            get => Convert.ToBase64String(this.ProductLicense);
            set
            {
                value = value ?? throw new ArgumentNullException(nameof(value));
                this.ProductLicense = Convert.FromBase64String(value);
            }
        }  

        public string FarmName => ClientId;
    }
}
