/*
 * Keeps a product key in memory and mirrors it to a single local-machine credential store entry.
 * The constructor loads the entry, SetProductKey saves it, and Clear deletes it. GetProductKey and
 * IsSet read only the cached field. ProvidersModule registers this provider and the SQL provider
 * as singletons, so each cache is shared for the container's lifetime.
 */
using Autofac;
using CredentialManagement;

namespace FoxCentral.Infrastructure.Common.Providers;

public class ProductKeyProvider : IProductKeyProvider
{
    private string _productKey;

    public ProductKeyProvider()
    {
        try
        {
            using var credential = CreateCredential();
            credential.Load();
            _productKey = credential.Password;
        }
        catch (Exception ex)
        {
            // Any load failure is rethrown with only the inner message, so resolving this
            // singleton fails.
            throw new Exception($"Failed to load product key from credential store. Error: {ex.Message}.");
        }
    }

    private Credential CreateCredential() => 
        new()
        {
            Target = "Cytemex.RPA.RPACentral.ProductKey", 
            PersistanceType = PersistanceType.LocalComputer, 
            Username = "ProductKey",
        };

    public void SetProductKey(string productKey)
    {
        _productKey = productKey;

        using var credential = CreateCredential();
        credential.Password = productKey;
        credential.Save();
    }

    public string GetProductKey() => _productKey;

    /// <summary>
    /// An empty key after Clear counts as unset, but a whitespace-only key counts as set.
    /// </summary>
    public bool IsSet() => !string.IsNullOrEmpty(_productKey);

    public void Clear()
    {
        _productKey = string.Empty;

        using var credential = CreateCredential();
        credential.Delete();
    }
}

public class ProvidersModule : Module
{
  protected override void Load(ContainerBuilder builder)
  {
    builder.RegisterType<ProductKeyProvider>().As<IProductKeyProvider>().SingleInstance();
    builder.RegisterType<SqlConfigurationProvider>().As<ISqlConfigurationProvider>().SingleInstance();
  }
}
