using FoxCentral.Infrastructure.Configuration;
using Microsoft.Extensions.Logging;
using System;
using System.Diagnostics;

namespace FoxCentral.Infrastructure.Services;

/// <summary>
/// This service handles the execution of processes on the current device. Use this service to execute powershell scripts, commands, or custom processes.
/// </summary>
public class ProcessService : IProcessService
{
    private readonly IPowershellConfigurationProvider powershellConfigurationProvider;
    private readonly ILogger<ProcessService> logger;

    public ProcessService(ILoggerFactory loggerFactory, IPowershellConfigurationProvider powershellConfigurationProvider)
    {
        this.powershellConfigurationProvider = powershellConfigurationProvider;
        this.logger = loggerFactory.CreateLogger<ProcessService>();
    }

    /// <summary>
    /// Executes a command using a process with the given argument
    /// </summary>
    /// <param name="command">The command to execute</param>
    public void ExecuteCommand(string command)
    {
        logger.LogInformation($"Running process with command {command}");
        var startInfo = new ProcessStartInfo("cmd.exe", $"/c {command}");
        RunProcess(startInfo);
    }

    /// <summary>
    /// Executes a process that runs a powershell script
    /// </summary>
    /// <param name="scriptFilePath"></param>
    /// <param name="args">Optional powershell script arguments</param>
    public void ExecutePowershellScriptFile(string scriptFilePath, string args = null)
    {
        // NOTE: Make sure to bypass ExecutionPolicy using the "-ExecutionPolicy Bypass"
        logger.LogInformation($"Running powershell script {scriptFilePath} with args {args}");

        var startInfo = new ProcessStartInfo(
                powershellConfigurationProvider.GetPowershellExePath(),
                "-ExecutionPolicy Bypass -File \"" + scriptFilePath + "\" " + args);

        RunProcess(startInfo);
    }

    private void RunProcess(ProcessStartInfo processInfo)
    {
        processInfo.CreateNoWindow = true;
        processInfo.UseShellExecute = false;

        processInfo.RedirectStandardError = true;
        processInfo.RedirectStandardOutput = true;
        Process process = null;
        var errorMessage = string.Empty;
        var output = string.Empty;
        try
        {
            process = Process.Start(processInfo);
            process.OutputDataReceived += (sender, e) =>
            {
                logger.LogDebug("command output>>" + e.Data);
                output += e.Data + Environment.NewLine;
            };

            process.ErrorDataReceived += (sender, e) =>
            {
                if (!string.IsNullOrWhiteSpace(e.Data))
                {
                    errorMessage += e.Data + Environment.NewLine;
                }
            };

            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            process.WaitForExit();
            logger.LogDebug($"command exit code>> {process.ExitCode}");
        }
        finally
        {
            if (process != null)
            {
                if (process.ExitCode != 0)
                {
                    var msg = string.IsNullOrWhiteSpace(errorMessage) ? output : errorMessage;
                    logger.LogError("command error>> " + msg);
                    throw new InvalidOperationException(errorMessage);
                }
                process.Close();
            }
        }
    }
}
