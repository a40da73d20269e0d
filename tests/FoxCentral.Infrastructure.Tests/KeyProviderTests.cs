/*
 * Tests the providers that read and write the credential store. xUnit creates a new class instance
 * for each test, so every test points Credential.StoreFolderVariable at a fresh temporary folder.
 * Dispose clears that variable and deletes the folder. Values are written through one provider
 * instance and read back through another, which shows they live in the store and not in the
 * object.
 */
using CredentialManagement;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Providers;
using Xunit;

namespace FoxCentral.Infrastructure.Tests;

/// <summary>
/// The providers over the credential store; each test gets an empty store folder of its own.
/// </summary>
public class KeyProviderTests : IDisposable
{
    /// <summary>
    /// The Guid gives each test instance its own folder.
    /// </summary>
    private readonly string storeFolder = Path.Combine(Path.GetTempPath(), "foxcentral-credentials-" + Guid.NewGuid());

    public KeyProviderTests()
    {
        Environment.SetEnvironmentVariable(Credential.StoreFolderVariable, storeFolder);
    }

    public void Dispose()
    {
        Environment.SetEnvironmentVariable(Credential.StoreFolderVariable, null);
        // A test that writes nothing leaves no folder behind.
        if (Directory.Exists(storeFolder))
        {
            Directory.Delete(storeFolder, true);
        }
    }

    [Fact]
    public void EmptyStore_NothingIsSet()
    {
        Assert.False(new ProductKeyProvider().IsSet());
        Assert.False(new LicenseAPIKeyProvider().IsSet());
        Assert.False(new SqlConfigurationProvider().IsRpacDbConnectionStringsSet());
    }

    [Fact]
    public void SavedProductKey_IsReadBackUntilCleared()
    {
        new ProductKeyProvider().SetProductKey("KEY-1");

        var provider = new ProductKeyProvider();
        Assert.Equal("KEY-1", provider.GetProductKey());

        provider.Clear();
        Assert.False(new ProductKeyProvider().IsSet());
    }

    [Fact]
    public void ServerInfo_NeedsAllThreeFields()
    {
        // A whitespace password leaves the server info unset, because all three fields must be
        // filled.
        new SqlConfigurationProvider().SetRpacDbServerInfo("127.0.0.1", "sa", " ");

        Assert.False(new SqlConfigurationProvider().IsRpacDbServerInfoSet());
    }
}
