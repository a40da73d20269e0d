/*
 * Checks that the licence check passes only when both the product key and the licence API key are
 * stored and non-blank. Each key is written through one provider and read back through new ones.
 * An environment variable that is set for each case and cleared afterwards decides where the
 * credential store lives.
 */
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web.Helpers;
using Xunit;

namespace FoxCentral.Web.Tests;

public class CredentialsCheckHelperTests
{
    [Theory]
    [InlineData(null, null, false)]
    [InlineData("   ", "test-api-key", false)]
    [InlineData("test-product-key", "", false)]
    [InlineData("test-product-key", "test-api-key", true)]
    public void LicensedOnlyWithBothKeysNonBlank(string productKey, string apiKey, bool expected)
    {
        // The credential store stand-in keeps its entries in this folder; it starts empty.
        var store = Directory.CreateTempSubdirectory("credentials").FullName;
        // This is set before any provider is created, so every write and read in the case goes to
        // the empty temporary folder.
        Environment.SetEnvironmentVariable("CREDENTIAL_STORE_DIR", store);
        try
        {
            var productKeyProvider = new ProductKeyProvider();
            var apiKeyProvider = new LicenseAPIKeyProvider();
            // A null key is left unwritten, so the first case checks a store with neither key.
            // Whitespace and empty keys are written and must still fail the check.
            if (productKey != null)
            {
                productKeyProvider.SetProductKey(productKey);
            }

            if (apiKey != null)
            {
                apiKeyProvider.SetAPIKey(apiKey);
            }

            // Read back through fresh providers, as the host does at start.
            Assert.Equal(expected, CredentialsCheckHelper.LicenseCheck(new LicenseAPIKeyProvider(), new ProductKeyProvider()));
        }
        finally
        {
            // This cleanup sits in finally, so a failed assertion leaves neither the variable nor
            // the folder behind for later tests.
            Environment.SetEnvironmentVariable("CREDENTIAL_STORE_DIR", null);
            Directory.Delete(store, true);
        }
    }
}
