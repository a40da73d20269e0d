/*
 * Reads and writes analytics settings as values under one registry key, through an injected
 * registry wrapper. The key path is built from the configured manufacturer and application name.
 * The opt-in and should-log getters return fixed values and never touch the registry. Every other
 * member rebuilds the key path on each call, so a blank path setting only fails when the region is
 * read or a value is written, not at construction.
 */
using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.Common.Wrappers;
using Microsoft.Extensions.Logging;
using System;

namespace FoxCentral.Infrastructure.Repositories;

public class AnalyticsConfigurationRepository : IAnalyticsConfigurationRepository
{
    private const string HasCompletedOptInKeyName = "OptInCompleted";
    private const string ShouldLogAnalyticsKeyName = "ShouldLog";
    private const string AnalyticsRegionKeyName = "AnalyticsRegion";
    private const string Wow6432Node = @"Software\WOW6432Node";
    private readonly IRegistryWrapper registryWrapper;
    private readonly RpaRegistryPathConfiguration registryConfig;
    private readonly ILogger<AnalyticsConfigurationRepository> logger;

    public AnalyticsConfigurationRepository(
        IRegistryWrapper registryWrapper,
        RpaRegistryPathConfiguration registryConfig,
        ILoggerFactory loggerFactory)
    {
        // All three dependencies are required; a null one throws ArgumentNullException here rather
        // than on first use.
        this.registryWrapper = registryWrapper ?? throw new ArgumentNullException(nameof(registryWrapper));
        this.registryConfig = registryConfig ?? throw new ArgumentNullException(nameof(registryConfig));

        loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        this.logger = loggerFactory.CreateLogger<AnalyticsConfigurationRepository>();
    }

    /// <inheritdoc/>
    public bool GetHasCompletedOptIn()
    {
        // Returns true no matter what SetHasCompletedOptIn last stored.
        return true;
    }

    /// <inheritdoc/>
    public bool GetShouldLogAnalytics()
    {
        // Returns false no matter what SetShouldLogAnalytics last stored.
        return false;
    }

    /// <inheritdoc/>
    public string GetAnalyticsRegion()
    {
        // Reads the region as a string from the key built by GetRpaBaseRegistryKeyPath, so blank
        // path settings raise InvalidOperationException here.
        return registryWrapper.GetStringKeyValue(this.GetRpaBaseRegistryKeyPath(), AnalyticsRegionKeyName);
    }

    /// <inheritdoc/>
    public void SetHasCompletedOptIn(bool valueToSet)
    {
        this.logger.LogInformation(
            $"Updating registry key '{HasCompletedOptInKeyName}' to '{valueToSet}'");

        // The bool goes through the wrapper's int-key method rather than being stored as a string.
        this.registryWrapper.SetBoolValueToIntKey(this.GetRpaBaseRegistryKeyPath(), HasCompletedOptInKeyName, valueToSet);
    }

    /// <inheritdoc/>
    public void SetShouldLogAnalytics(bool valueToSet)
    {
        this.logger.LogInformation(
            $"Updating registry key '{ShouldLogAnalyticsKeyName}' to '{valueToSet}'");

        this.registryWrapper.SetBoolValueToIntKey(this.GetRpaBaseRegistryKeyPath(), ShouldLogAnalyticsKeyName, valueToSet);
    }

    /// <inheritdoc/>
    public void SetAnalyticsRegion(string valueToSet)
    {
        this.logger.LogInformation(
            $"Updating registry key '{AnalyticsRegionKeyName}' to '{valueToSet}'");

        this.registryWrapper.SetStringValue(this.GetRpaBaseRegistryKeyPath(), AnalyticsRegionKeyName, valueToSet);
    }

    /// <summary>
    /// Example: Manufacturer "Vendor" and AppName "Tool" give Software\WOW6432Node\Vendor\Tool.
    /// Manufacturer is checked first; a null, empty or whitespace value in either throws an
    /// InvalidOperationException with no message.
    /// </summary>
    private string GetRpaBaseRegistryKeyPath()
    {
        if (string.IsNullOrWhiteSpace(this.registryConfig.Manufacturer))
        {
            throw new InvalidOperationException();
        }

        if (string.IsNullOrWhiteSpace(this.registryConfig.AppName))
        {
            throw new InvalidOperationException();
        }

        return $@"{Wow6432Node}\{this.registryConfig.Manufacturer}\{this.registryConfig.AppName}";
    }
}
