/*
 * Checks BotHelper's rule for skipping bot machine-name validation. Each helper is built from one
 * VPN setting string of semicolon-separated entries. Each theory case asks whether a single bot
 * address matches one of those entries.
 */
using System.Net;
using System.Reflection;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.SignalR;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace FoxCentral.Web.Tests;

public class BotHelperTests
{
    // The VPN rule never reaches the connection lookup; any call on it fails the test.
    public class UnusedProxy : DispatchProxy
    {
        protected override object Invoke(MethodInfo targetMethod, object[] args) => throw new InvalidOperationException(targetMethod.Name);
    }

    /// <summary>
    /// Only the VPN setting changes between helpers. The loggers discard their output, and each
    /// helper gets a new work tracker.
    /// </summary>
    private static BotHelper Helper(string vpnSetting) =>
        new BotHelper(
            DispatchProxy.Create<IBotConnectionLookupService, UnusedProxy>(),
            new WorkTracker(NullLoggerFactory.Instance),
            new BotVpnSettings { IpAddress = vpnSetting },
            NullLoggerFactory.Instance);

    [Theory]
    [InlineData("127.0.0.5", true)]
    [InlineData("127.0.1.15", true)]
    [InlineData("127.0.1.21", false)]
    [InlineData("127.0.3.1", false)]
    public void SkipsNameValidationForVpnAddressesAndRanges(string botIp, bool expected)
    {
        // A bad entry is skipped without disabling the others.
        var helper = Helper("127.0.0.5;127.0.1.10 - 127.0.1.20;not-an-address;127.0.2.0/24");

        Assert.Equal(expected, helper.ShouldSkipBotMachineNameValidation(IPAddress.Parse(botIp)));
    }

    [Fact]
    public void NoVpnSettingNeverSkips()
    {
        // An empty setting yields no entries, so even loopback is not skipped.
        Assert.False(Helper("").ShouldSkipBotMachineNameValidation(IPAddress.Loopback));
    }
}
