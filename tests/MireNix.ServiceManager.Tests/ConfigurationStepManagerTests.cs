/*
 * Drives the service manager's configuration steps end to end against the files of a
 * ServiceManagerRun. Command-line flags choose the steps, and TryProcessSteps runs them. The tests
 * then read back the service state, the HTTP bindings, the registry values and the settings XML.
 * Restarting stops and then starts the service. Updating the HTTPS certificate rebinds the port,
 * rewrites the registry and XML settings, and verifies the service over HTTPS. A failure part way
 * through rolls the earlier steps back.
 */
using FoxCentral.Infrastructure.Common.Wrappers;
using MireNix.ServiceManager.Configuration;
using MireNix.ServiceManager.Helpers;
using Xunit;

namespace MireNix.ServiceManager.Tests;

public class ConfigurationStepManagerTests
{
    /// <summary>
    /// This is the service state for a running service, used where a test needs nothing else from
    /// the service.
    /// </summary>
    private const string Running = "{\"Status\":\"Running\"}";

    [Theory]
    [InlineData(true, false, "StopServiceStep,StartServiceStep")]
    [InlineData(false, true, "UnbindOldCertificateStep,UpdateShortcutsStep,BindNewCertificateStep,UpdateRegistryConfigStep,UpdateXmlConfigurationStep,RemoveTrialCertificateStep,VerifyServiceStep")]
    [InlineData(true, true, "StopServiceStep,UnbindOldCertificateStep,UpdateShortcutsStep,BindNewCertificateStep,UpdateRegistryConfigStep,UpdateXmlConfigurationStep,RemoveTrialCertificateStep,StartServiceStep,VerifyServiceStep")]
    public void Flags_GiveTheStepsInOrder(bool restartApp, bool updateHttpsCert, string steps)
    {
        var run = new ServiceManagerRun(Running);
        // The flags combine: the certificate arguments come first, then --restartapp when it is
        // asked for.
        var args = (updateHttpsCert ? ServiceManagerRun.HttpsArgs(8443) : Array.Empty<string>())
            .Concat(restartApp ? new[] { "--restartapp" } : Array.Empty<string>()).ToArray();

        var manager = run.StepManager(args);

        // Steps are compared by type name in order. With both flags, the certificate steps sit
        // between stop and start, and verify comes last.
        Assert.Equal(steps, string.Join(",", manager.Steps.Select(s => s.GetType().Name)));
    }

    [Fact]
    public void RestartApp_StopsAndStartsTheService()
    {
        var run = new ServiceManagerRun("{\"Status\":\"Running\",\"StartCommand\":\"sleep 30\"}");

        run.StepManager("--restartapp").TryProcessSteps();

        // The stand-in runs the start command only for a stopped service, so a process means stop came first.
        var pid = System.Text.Json.JsonDocument.Parse(run.ServiceState).RootElement.GetProperty("ProcessId").GetInt32();
        // The sleep process is killed so it does not outlive the test.
        using var started = System.Diagnostics.Process.GetProcessById(pid);
        started.Kill();
        Assert.Contains("\"Running\"", run.ServiceState);
    }

    [Fact]
    public void ServiceThatCannotBeStopped_RollsBackBeforeAnySettingChanges()
    {
        // AcceptsStop false makes the stop step fail, and stop is the first step when both flags
        // are given.
        var run = new ServiceManagerRun("{\"Status\":\"Running\",\"AcceptsStop\":false}");
        var before = File.ReadAllText(run.SettingsFile);

        run.StepManager(ServiceManagerRun.HttpsArgs(8443).Append("--restartapp").ToArray()).TryProcessSteps();

        // The settings file, the bindings and the service status are all as they were, so nothing
        // after the failed stop stays applied.
        Assert.Equal(before, File.ReadAllText(run.SettingsFile));
        Assert.DoesNotContain(":8443", run.Bindings);
        Assert.Contains("\"Running\"", run.ServiceState);
    }

    [Fact]
    public async Task UpdateHttpsCert_WithTheServiceAnswering_KeepsTheNewSettings()
    {
        var run = new ServiceManagerRun(Running);
        // The ping target listens on the new port, so the verify step after the restart finds the
        // service answering there.
        var port = ServiceManagerRun.FreePort();
        await using var target = await ServiceManagerRun.StartPingTarget(port);

        run.StepManager(ServiceManagerRun.HttpsArgs(port).Append("--restartapp").ToArray()).TryProcessSteps();

        var xml = File.ReadAllText(run.SettingsFile);
        Assert.Contains($"<ServicePort>{port}</ServicePort>", xml);
        Assert.Contains($"<HttpsCertificateThumbprint>{ServiceManagerRun.Certificate.Thumbprint}</HttpsCertificateThumbprint>", xml);
        // The new registry port, the new binding and the missing 443 binding show that each step
        // kept its change.
        Assert.Equal(port.ToString(), new FileRegistryWrapper().GetStringKeyValue(ServiceManagerRun.RegistryKey, "port"));
        Assert.Contains($"sslcert ipport=0.0.0.0:{port} certhash={ServiceManagerRun.Certificate.Thumbprint}", run.Bindings);
        Assert.DoesNotContain("0.0.0.0:443 ", run.Bindings);
    }

    [Fact]
    public void UpdateHttpsCert_WithFailingVerify_RollsBackEveryStep()
    {
        var run = new ServiceManagerRun(Running);
        // No ping target is started on this port, so verify fails. Every earlier change then goes
        // back to port 443 and the old thumbprint.
        var port = ServiceManagerRun.FreePort();

        run.StepManager(ServiceManagerRun.HttpsArgs(port).Append("--restartapp").ToArray()).TryProcessSteps();

        var xml = File.ReadAllText(run.SettingsFile);
        Assert.Contains("<ServicePort>443</ServicePort>", xml);
        Assert.Contains($"<HttpsCertificateThumbprint>{ServiceManagerRun.OldThumbprint}</HttpsCertificateThumbprint>", xml);
        var registry = new FileRegistryWrapper();
        Assert.Equal("443", registry.GetStringKeyValue(ServiceManagerRun.RegistryKey, "port"));
        Assert.Equal(ServiceManagerRun.OldThumbprint, registry.GetStringKeyValue(ServiceManagerRun.RegistryKey, "thumbprint"));
        Assert.Contains($"sslcert ipport=0.0.0.0:443 certhash={ServiceManagerRun.OldThumbprint}", run.Bindings);
        Assert.DoesNotContain($":{port} ", run.Bindings);
    }

    [Fact]
    public void XmlMapping_NodeMissingForAProperty_ThrowsAndLeavesTheFile()
    {
        var run = new ServiceManagerRun(Running);
        // The settings hold only ServicePort, so mapping the other properties finds no node to
        // write.
        File.WriteAllText(run.SettingsFile, "<configuration><RpaStartupConfiguration><ServicePort>443</ServicePort></RpaStartupConfiguration></configuration>");
        var target = new ConfigurationManagementTarget { SettingsFilePath = run.SettingsFile, ConfigurationObjectPath = "/configuration/RpaStartupConfiguration" };
        var config = new FoxCentral.Infrastructure.Configuration.RpaStartupConfiguration { ServiceIpAddress = "0.0.0.0", ServicePort = 8443, HttpsCertificateThumbprint = "AB", ServiceUrl = "127.0.0.1" };

        // The exception is thrown before the file is saved, so the file still holds the original
        // port.
        Assert.Throws<NullReferenceException>(() => new XmlFileHelper().MapObjectToXmlInnerText(target, config));
        Assert.Contains("<ServicePort>443</ServicePort>", File.ReadAllText(run.SettingsFile));
    }
}
