namespace FoxCentral.Web.Analytics
{
    /// <summary>
    /// Represents a nas client factory.
    /// </summary>
    public interface IAnalyticsServicesClientFactory
    {
        /// <summary>
        /// Creates a <see cref="IAnalyticsServicesClient"/> for the RPA product.
        /// </summary>
        /// <returns>An analytics services client.</returns>
        IAnalyticsServicesClient GetClient();
    }
}
