using Cytemex.Analytics.Services.Common.Enums;

namespace FoxCentral.Web.Analytics
{
    /// <summary>
    /// Represents a service to retrieve analytics configuration.
    /// </summary>
    public interface IAnalyticsService
    {
        /// <summary>
        /// Gets if the user opted into sharing analytics metrics.
        /// </summary>
        /// <returns>True if the user opted in.</returns>
        bool GetOptIn();

        /// <summary>
        /// Gets the desired region to store metrics in.
        /// </summary>
        /// <returns>The region store metrics in.</returns>
        string GetRegion();

        /// <summary>
        /// Gets the environment that the metrics will be reported to.
        /// </summary>
        /// <returns>The environment type.</returns>
        EnvironmentType GetEnvironment();
    }
}
