/*
 * Contract for storing, reading, checking and clearing a product key; RegistryHelper reads it.
 */
namespace FoxCentral.Infrastructure.Common.Providers
{
    public interface IProductKeyProvider
    {
        public void SetProductKey(string productKey);

        public string GetProductKey();

        public bool IsSet();

        public void Clear();
    }
}
