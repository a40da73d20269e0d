/*
 * Contract to read and write three analytics settings: whether opt-in was completed, whether to
 * log analytics, and a region string.
 */
namespace FoxCentral.Infrastructure.Repositories;

public interface IAnalyticsConfigurationRepository
{
    bool GetHasCompletedOptIn();
    bool GetShouldLogAnalytics();
    string GetAnalyticsRegion();
    void SetHasCompletedOptIn(bool valueToSet);
    void SetShouldLogAnalytics(bool valueToSet);
    void SetAnalyticsRegion(string valueToSet);
}
