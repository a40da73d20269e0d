/*
 * Carries one integer size limit in megabytes; nothing here enforces it.
 */
namespace FoxCentral.Infrastructure.Configuration
{
    public class DatasetSettings
    {
        public int MaximumSizeInMb { get; set; }
    }
}
